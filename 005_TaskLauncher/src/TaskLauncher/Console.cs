using System;
using System.Windows.Controls;

namespace Utils
{
    /// <summary>
    /// The task process's screen log: the text box of its window. GetConsolePos counts from 1 (the
    /// place the next character goes), ClearTextFromPos from 0, so a status line printed after
    /// pos = GetConsolePos() is taken back with ClearTextFromPos(pos - 1).
    /// </summary>
    public class Console
    {
        readonly TextBox box;

        public Console(TextBox box)
        {
            this.box = box;
        }

        public void Print(string text)
        {
            box.AppendText(text);
            box.ScrollToEnd();
        }

        public void Ok(string text)
        {
            Print(text);
        }

        public void Error(string text)
        {
            Print("Error: " + text);
        }

        public void Warning(string text)
        {
            Print("Warning: " + text);
        }

        public void Debug(string text)
        {
            Print(text);
        }

        public int GetConsolePos()
        {
            return box.Text.Length + 1;
        }

        /// <summary>Removes the text from pos to the end; a position before the start counts as 0.</summary>
        public void ClearTextFromPos(int pos)
        {
            pos = Math.Max(0, pos);
            if (pos < box.Text.Length)
                box.Text = box.Text.Substring(0, pos);
        }
    }
}
