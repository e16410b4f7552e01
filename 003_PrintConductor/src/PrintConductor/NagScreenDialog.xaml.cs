/*
 * Shows a trial reminder dialog that rotates through a fixed table of characters, each giving one
 * line of advice with a face picture and a signature. On load it captures the grid's column
 * widths, reads the advice position saved in user settings and stores the next position, then
 * shows the current entry. Back and Next step through the table with wraparound, and ChangeAdvice
 * redraws the text, swaps the picture and text columns on odd positions, and raises
 * PropertyChanged so FaceSource is read again. Two entries have their advice text replaced by
 * items from extra localized lists that advance on each visit.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;

namespace PrintConductor
{
    /// <summary>
    /// Interaction logic for NagScreenDialog.xaml
    /// </summary>
    public partial class NagScreenDialog : Window, INotifyPropertyChanged
    {
        #region Notify

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Copies the delegate to a local first so a handler removed between the null check and the
        /// call cannot cause a null invocation.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion

        /// <summary>
        /// Current position in PersonData; it may leave the valid range after a step until
        /// AdIdxCorrect wraps it.
        /// </summary>
        int AdIdx = 0;

        /// <summary>
        /// Depends on AdIdx, so it only changes for listeners when ChangeAdvice raises
        /// PropertyChanged.
        /// </summary>
        public string FaceSource => "/Images/Persons/" + PersonData[AdIdx].Face;

        /// <summary>
        /// Widths of the face column and the text column as set in XAML, kept so ChangeAdvice can
        /// swap them back and forth.
        /// </summary>
        GridLength col1w, col2w;

        /// <summary>
        /// The dialog window style is applied before InitializeComponent builds the XAML content.
        /// </summary>
        public NagScreenDialog()
        {
            (System.Windows.Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Captured before ChangeAdvice runs, because after a swap these columns would hold
            // exchanged widths.
            col1w = Persons_grd.ColumnDefinitions[1].Width;
            col2w = Persons_grd.ColumnDefinitions[2].Width;
            // Read before Reset, which returns every user setting to its default and would discard
            // the stored index; the value saved is one ahead, so the next dialog starts on the
            // following entry.
            AdIdx = Properties.Settings.Default.AdviceIdx;
            Properties.Settings.Default.Reset();
            Properties.Settings.Default.AdviceIdx = AdIdx + 1;
            Properties.Settings.Default.Save();
            Text1_txt.Text = string.Format(Utils.Localization.T._("You are using a trial version of PrintConductor, which will fully unlock in {0}.", ""), "", string.Format("{0} days, {1} hours", 7, 0));
            Text2_txt.Text = string.Format(Utils.Localization.T._("Purchasing PrintConductor removes this dialog and unlocks all features, including {0}.", ""), "");
            ChangeAdvice(0);
        }

        private void Window_Close(object sender, RoutedEventArgs e)
        {
            // Reports true to the caller of ShowDialog.
            DialogResult = true;
            Close();
        }

        private void Buy_Click(object sender, RoutedEventArgs e)
        {
            // Opens the link returned by the App's GetOrderLink through the shell's default
            // handler.
            System.Diagnostics.Process.Start((System.Windows.Application.Current as App).GetOrderLink("NagDialog", "Upgrade"));
        }

        private void BackButton_Click(object sender, RoutedEventArgs e)
        {
            ChangeAdvice(-1);
        }

        private void NextButton_Click(object sender, RoutedEventArgs e)
        {
            ChangeAdvice(+1);
        }

        /// <summary>
        /// Moves by plus (0 redraws the current entry, -1 and +1 step), wraps the index, lays out
        /// the grid, then rebuilds the advice text.
        /// </summary>
        void ChangeAdvice(int plus)
        {
            AdIdx += plus;
            AdIdxCorrect();
            // Odd positions put the face in column 2 and the text in column 1, swapping the widths
            // too so each column keeps its own size; for example, at AdIdx 3 column 2 gets col1w.
            if (AdIdx % 2 != 0)
            {
                Grid.SetColumn(Face_img, 2);
                Grid.SetColumn(Advice_txt, 1);
                Persons_grd.ColumnDefinitions[1].Width = col2w;
                Persons_grd.ColumnDefinitions[2].Width = col1w;
            }
            else
            {
                Grid.SetColumn(Face_img, 1);
                Grid.SetColumn(Advice_txt, 2);
                Persons_grd.ColumnDefinitions[1].Width = col1w;
                Persons_grd.ColumnDefinitions[2].Width = col2w;
            }

            // Computed after the index is corrected, since GetAddedContent indexes PersonData
            // directly.
            var runtext = GetAddedContent();
            Advice_txt.Inlines.Clear();
            Advice_txt.Inlines.Add(runtext);
            // Appends the character's name in italics on its own line as the signature.
            Advice_txt.Inlines.Add(new Run("\n — " + PersonData[AdIdx].Name) { FontStyle = FontStyles.Italic });

            OnPropertyChanged("");
        }

        /// <summary>
        /// Wraps by a single jump, not modulo: below 0 goes to the last entry and at or past the
        /// length goes to 0, which fits steps of one. With 21 entries, Back from 0 gives -1 and
        /// then 20.
        /// </summary>
        private void AdIdxCorrect()
        {
            if (AdIdx<0)
            {
                AdIdx = PersonData.Length - 1;
            }
            else if (AdIdx>=PersonData.Length)
            {
                AdIdx = 0;
            }
        }
        
        class PersonData_c
        {
            /// <summary>
            /// Face names an image under /Images/Persons/; RTuple is the advice text, also used as
            /// a key by GetAddedContent.
            /// </summary>
            public string Face, Name, RTuple, TupleType;
        }

        /// <summary>
        /// Order matters: odd or even position picks the layout, and the first two RTuple strings
        /// must stay equal to the case labels in GetAddedContent.
        /// </summary>
        static PersonData_c[] PersonData=
        {
            new PersonData_c {Face = "grann_zmey.png", Name = "Grann Zmey, Russian folklore", RTuple="making symbolic models", TupleType="with actual names"},
            new PersonData_c {Face = "Avengers.png", Name = "Avengers, The Avengers (2012)", RTuple="knocking off a great number of alien invaders", TupleType="with a small group of allies"},
            new PersonData_c {Face = "Sherlock.png", Name = "Sherlock Holmes, Sherlock", RTuple="struggling with heavy opiate addiction", TupleType="and a wondrously clever mind"},
            new PersonData_c {Face = "Sponge.png", Name = "SpongeBob SquarePants, SpongeBob SquarePants", RTuple="being a good performer in kelp hammering", TupleType="and being a great cartoon character"},
            new PersonData_c {Face = "Lebowski.png", Name = "Jeffrey Lebowski, The Big Lebowski", RTuple="being an aging stoner, not eating organic enough", TupleType="despite being an action icon of our lazy age"},
            new PersonData_c {Face = "Iorg.png", Name = "Iorg, Eureka!", RTuple="owning a dirigible hotel", TupleType="and being cool everywhere"},
            new PersonData_c {Face = "King.png", Name = "King, Adventure Time", RTuple="being a successful wizard and king one day", TupleType="and an insane villain the other day"},
            new PersonData_c {Face = "Darcy.png", Name = "Fitzwilliam Darcy, Pride & Prejudice", RTuple="being a charming and rich chap", TupleType="and one of the best love interests of the last centuries"},
            new PersonData_c {Face = "H_Simpson.png", Name = "Homer Simpson, The Simpsons", RTuple="being dumb as a rock", TupleType="and very funny"},
            new PersonData_c {Face = "Bob.png", Name = "Bob Belcher, Bob's Burgers", RTuple="operating a mediocre burger joint", TupleType="and being a good family guy"},
            new PersonData_c {Face = "Saul.png", Name = "Saul Goodman, Breaking Bad", RTuple="being an attorney bent on supporting criminals", TupleType="but a balanced family man"},
            new PersonData_c {Face = "Valuev.png", Name = "Alexandr Valuev, Russian chess", RTuple="being a 4-time Russian champion in retrograde analysis", TupleType="but is an awkward mushroom giant"},
            new PersonData_c {Face = "Maksutov.png", Name = "Andrey Maksutov, soldier program", RTuple="being a primitive idiot and killer", TupleType="but cursed of being a main character"},
            new PersonData_c {Face = "Seinfeld.png", Name = "Jerry Seinfeld, Seinfeld", RTuple="being an ordinary comedian", TupleType="but teleporting to top of the fame of his time"},
            new PersonData_c {Face = "Jerome.png", Name = "Jerome K. Jerome, Russian translation", RTuple="knowing a lot about the human dog", TupleType="but are drawing title card as a pirate"},
            new PersonData_c {Face = "Patrar.png", Name = "Patrar (Ciphus Xvostatus), Patrarology", RTuple="being a very tailed ancient astronomer", TupleType="but cannot foresee his own future"},
            new PersonData_c {Face = "Chapaev.png", Name = "Vasiliy Chapaev, Chapaev and Emptiness", RTuple="knowing egyptian literacy", TupleType="but foolishly mistakes it for civil war time epic novel"},
            new PersonData_c {Face = "Gromov.png", Name = "Mikhail Gromov, high altitude glider flight", RTuple="flying in anoxical and cold heights", TupleType="getting sincere pleasure out of it"},
            new PersonData_c {Face = "Reno.png", Name = "Inspector Reno, The Assasin", RTuple="being a decent french cop with good vices", TupleType="and a dedicaded circus manager sinapist"},
            new PersonData_c {Face = "Michael.png", Name = "Michael Bluth, Arrested Development", RTuple="being a loving dad and a necessary working member family", TupleType="without which the whole business would be bankrupt"},
            new PersonData_c {Face = "Monty.png", Name = "Monty Montgomery, The Life of David Gale", RTuple="being regardful to ecology of our planet", TupleType="and a skilled orator"},
        };

        /// <summary>
        /// Separate counters for the two special entries; they belong to this dialog instance, so
        /// they restart for each new dialog.
        /// </summary>
        int AddedContentIdx = 0;
        int RewardTypeIdx = 0;

        /// <summary>
        /// Returns the entry's RTuple unless it matches a special case; then it returns the list
        /// item at the counter and moves the counter on. Clamp bounds the counter by the last
        /// index, so with six names the sixth visit gives the last name, and later visits repeat
        /// it.
        /// </summary>
        string GetAddedContent()
        {
            String TextRes = PersonData[AdIdx].RTuple;
            switch (TextRes)
            {
                case "making symbolic models":
                    {
                        AddedContentIdx = Utils.NumericExtensions.Clamp(AddedContentIdx, 0, fnames.Length - 1);
                        TextRes = fnames[AddedContentIdx++];
                        break;
                    }
                case "knocking off a great number of alien invaders":
                    {
                        RewardTypeIdx = Utils.NumericExtensions.Clamp(RewardTypeIdx, 0, PriceIdeas.Length - 1);
                        TextRes = PriceIdeas[RewardTypeIdx++];
                        break;
                    }
            }
            return TextRes;
        }

        /// <summary>
        /// Static, so these strings are localized once when the class is first used, in the
        /// language active then.
        /// </summary>
        static string[] fnames=
        {
            Utils.Localization.T._("Eugene O'Neill", ""),
            Utils.Localization.T._("Sigmund Freud", ""),
            Utils.Localization.T._("Louis Lyumyer", ""),
            Utils.Localization.T._("Salvador Dali", ""),
            Utils.Localization.T._("Jacque Tati", ""),
            Utils.Localization.T._("Marry Poppins", ""),
        };

        /// <summary>
        /// Listed in order of use by the Avengers entry; GetAddedContent takes one per visit.
        /// </summary>
        static string[] PriceIdeas =
        {
            Utils.Localization.T._("A small font color change that make no real sense", ""),
            Utils.Localization.T._("Default button replacement by worse version", ""),
            Utils.Localization.T._("Space key freeze, which is by now has become dictatorian standard", ""),
            Utils.Localization.T._("Extraset of random friendly livesystem notifications", ""),
            Utils.Localization.T._("Processor spike during web page scrolling", ""),
            Utils.Localization.T._("Minutely auto close of current work, especially when it lacks saving capabilities", ""),
        };
    }
}
