namespace FindReplace
{
   /// <summary>
   /// Editable text with a selection; offsets and lengths refer to Text.
   /// </summary>
   public interface IEditor
   {
      string Text { get; }
      int SelectionStart { get; }
      int SelectionLength { get; }
      void Select(int start, int length);
      void Replace(int start, int length, string ReplaceWith);
      void BeginChange();
      void EndChange();
   }
}
