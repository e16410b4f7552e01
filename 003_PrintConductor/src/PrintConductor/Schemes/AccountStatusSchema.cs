/*
 * Runs a trial-reminder window that rotates through a list of quoted entries, each shown as a
 * picture beside a text passage with an italic signature. When the window loads, ConnectInstance
 * saves two column widths, takes a start index from a counter on the application object and
 * advances that counter, fills the two notices, and renders the first entry. The previous and next
 * handlers both go through ForgotInstance, which shifts and wraps the index, mirrors the layout on
 * odd indexes, rebuilds the passage, and raises PropertyChanged so the bound FaceSource picture
 * follows. One handler closes the dialog with a true result, and another opens a shell target
 * obtained from the application.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace PrintConductor.Schemes
{

/// <summary>
/// Interaction logic for NagScreenDialog.xaml
/// </summary>
public partial class AccountStatusSchema : Window, System.ComponentModel.INotifyPropertyChanged
{
	/// <summary>
	/// Index into _RecordStrategy of the entry on screen; its parity also decides which side the
	/// picture sits on, and FaceSource reads it.
	/// </summary>
	private int m_AuthenticationStrategy = 0; // current strategy index
	/// <summary>
	/// Position in fieldStrategy of the next phrase for entries whose content is "m"; it starts at
	/// 0 for each window instance.
	/// </summary>
	private int _ModelStrategy;
	/// <summary>
	/// Position in _SystemStrategy of the next phrase for entries whose content is "l"; it starts
	/// at 0 for each window instance.
	/// </summary>
	private int _ExceptionStrategy;
	/// <summary>
	/// Widths of grid columns 1 and 2 as laid out in XAML, captured on load so ForgotInstance can
	/// swap them and swap them back without losing the originals.
	/// </summary>
	private GridLength roleStrategy, m_ClientStrategy;
	/// <summary>
	/// Rotating phrases used in place of a quote for entries whose content is "m"; each string goes
	/// through the localization lookup once, when the class is initialized.
	/// </summary>
	static private string[] fieldStrategy =
	{
		Utils.Localization.T._("I believe that one day \"Print Conductor\" will be synonymous with \"printing automation\" in office environment."),
		Utils.Localization.T._("Print Conductor is a combination of powerful printing core and intuitive modern graphics interface. Anybody can start printing documents with just 3 mouse clicks!"),
		Utils.Localization.T._("Print Conductor can print files in 78 formats, including PDFs, Microsoft Word and Excel files, AutoCAD and SolidWorks drawings, JPEG, TIFF and PNG image files and many more!"),
		Utils.Localization.T._("Printing Microsoft Outlook messages with attached documents is easy. For example, John Smith managed to print 6000 messages in one printing session using Print Conductor!"),
		Utils.Localization.T._("Print Conductor can now collate printed file copies and print in both simplex and duplex mode."),
		Utils.Localization.T._("Print Conductor can choose a paper source by PDF page size or fit a document page to paper sheet size!")
	};
	/// <summary>
	/// Rotating phrases used in place of a quote for entries whose content is "l", localized once
	/// at class initialization.
	/// </summary>
	static private string[] _SystemStrategy =
	{
		Utils.Localization.T._("The new powerful PDF processing component raises Print Conductor to new levels of PDF file printing quality!"),
		Utils.Localization.T._("Print Conductor can predict the amount of paper required to print a list of documents!"),
		Utils.Localization.T._("With Print Conductor, you can now print PDF Portfolio files and automatically check digital certificates used for PDF signing!"),
		Utils.Localization.T._("Printing documents from ZIP and RAR archives is now featured in Print Conductor!"),
		Utils.Localization.T._("Printing an entire document, or a specific page range, is now possible with Print Conductor!"),
		Utils.Localization.T._("Software developer can take advantage of Print Conductor's API.")
	};

	/// <summary>
	/// Entries cycled by the index; each holds a picture file name under resources/peoples, a
	/// signature line, and either a literal passage or the marker "m" or "l" that ComputeInstance
	/// swaps for a rotating phrase.
	/// </summary>
	private static WriterMethod[] _RecordStrategy =
	{
		new WriterMethod() { definitionMethod = "Victor-avatar-160x160.png", m_ComparatorMethod = @"Victor Hale, zenbeZo SIA", initializerMethod = "m", m_SerializerMethod = "start_order_bm01" },
		new WriterMethod() { definitionMethod = "Oscar-avatar-80x80.png", m_ComparatorMethod = @"Oscar Lindqvist, zenbeZo SIA", initializerMethod = "l", m_SerializerMethod = "start_order_jl01" },
		new WriterMethod { definitionMethod = "Julien-Marchand-avatar-80x80.png", m_ComparatorMethod = @"Julien Marchand, Maplewood Child Care Services, Canada", initializerMethod = @"Print Conductor is a real time saver! It prints all my handouts in kits ready to be given to our meeting participants. No assembly required!", m_SerializerMethod = "start_order_bl01" },
		new WriterMethod { definitionMethod = "Neil-Porter-avatar-80x80.png", m_ComparatorMethod = @"Neil Porter, The Harbourline Group, UK", initializerMethod = @"I work with printing solutions everyday and have found this product and the support to be excellent. Print Conductor really does make the batch printing of multiple documents so simple!", m_SerializerMethod = "start_order_by01" },
		new WriterMethod() { definitionMethod = "R.K.-Tan-avatar-80x80.png", m_ComparatorMethod = @"R.K. Tan, Eastbay Consultancy, Malaysia", initializerMethod = @"Your customers service is EXCELLENT – I received prompt replies, patience and understanding from you all and more importantly. You all went the extra mile to assist me with my need!", m_SerializerMethod = "start_order_ke01" },
		new WriterMethod() { definitionMethod = "Paolo-Ferri-avatar-80x80.png", m_ComparatorMethod = @"Paolo Ferri, Italy", initializerMethod = @"Print Conductor has done a great job, and allowed me to print quickly all files, of different types: html, jpg, pdf and so on; all at once. Customer support service is also excellent!", m_SerializerMethod = "start_order_cg01" },
		new WriterMethod { definitionMethod = "Lucia-Moreno-Vidal-avatar-80x80.png", m_ComparatorMethod = @"Lucia Moreno Vidal, AP Manager in Brightmart Companies Mexico", initializerMethod = @"I found Print Conductor as a great saving-time tool, this will be part of my growing process in this phase in Brightmart Mexico.", m_SerializerMethod = "start_order_kp01" },
		new WriterMethod() { definitionMethod = "Tomas-Aguirre-avatar-80x80.png", m_ComparatorMethod = @"Tomás Aguirre, Argentina", initializerMethod = @"I always use Print Conductor and finally lose no time opening files one by one to print. Thanks for this Great Program and for your help!", m_SerializerMethod = "start_order_mr01" },
		new WriterMethod { definitionMethod = "Dan-Whitfield-avatar-80x80.png", m_ComparatorMethod = @"Dan Whitfield, www.lingoworks.example", initializerMethod = @"Print Conductor makes it a breeze for me to print a bunch of customer invoices. I just add the folder containing the invoices and start it chugging along.", m_SerializerMethod = "start_order_sp01" },
		new WriterMethod { definitionMethod = "Kai-Brandt-avatar-80x80.png", m_ComparatorMethod = @"K. Brandt, Fire Station, NRW, Germany", initializerMethod = @"In addition to high-quality software products, zenbeZo company has top-class customer service. I would definitely recommend it!", m_SerializerMethod = "start_order_lm01" },
		new WriterMethod() { definitionMethod = "Nadia Haddad-avatar-80x80.png", m_ComparatorMethod = @"Nadia Haddad, Cedarline Holding, Lebanon", initializerMethod = @"I like your application. I use it once or twice per month!", m_SerializerMethod = "start_order_mb01" },
		new WriterMethod() { definitionMethod = "Carla Benson-avatar-80x80.png", m_ComparatorMethod = @"Carla Benson, Brennan && Vale, USA", initializerMethod = @"Your software is a GODSEND! I recommend it to everyone.", m_SerializerMethod = "start_order_ld01" },
		new WriterMethod { definitionMethod = "Glen Foster-avatar-80x80.png", m_ComparatorMethod = @"Glen Foster, Redstone Resources,  USA", initializerMethod = @"Huge timesaver – keeps getting better with every new release. Thank you!", m_SerializerMethod = "start_order_my01" },
		new WriterMethod() { definitionMethod = "Pieter Claes-avatar-80x80.png", m_ComparatorMethod = @"Pieter Claes, Clearflow BVBA, Belgium", initializerMethod = @"I'm already using Print Conductor for a couple of years and it has already saved me a lot of time!", m_SerializerMethod = "start_order_wv01" },
		new WriterMethod { definitionMethod = "Walt-Dobbs-avatar-80x80.png", m_ComparatorMethod = @"Walt Dobbs, USA", initializerMethod = @"Print Conductor is really awesome tool that gives me a lot more options for management of PDF and other document production. One of the best things I like about Print Conductor is the amazing customer support and constant innovation. I've asked for several modifications/features that don't come with the initial set-up, and was pleasantly surprised how quickly I was instructed on how to add the new feature. I'm clearly a fan!", m_SerializerMethod = "start_order_lb01" },
		new WriterMethod() { definitionMethod = "Evan-Castillo-80x80.png", m_ComparatorMethod = @"Evan Castillo, USA", initializerMethod = @"I would describe Print Conductor as the Ultimate Office Print Utility, especially if an office is working with printing many separate documents. It has become a core part of printing for me.", m_SerializerMethod = "start_order_af01" },
		new WriterMethod() { definitionMethod = "Helen-Price-80x80.png", m_ComparatorMethod = @"Helen Price, Hollis Greenhouses Inc., USA", initializerMethod = @"Without Print Conductor, it would take up too much of my time just to print the documents. You have really saved my sanity during our busy Spring season!", m_SerializerMethod = "start_order_dm01" },
		new WriterMethod() { definitionMethod = "Roy-Galloway-80x80.png", m_ComparatorMethod = @"Roy Galloway, Lakeside Manufacturing Company, USA", initializerMethod = @"It is truly a pleasure to correspond with a company such as yours that is so responsive and accommodating!", m_SerializerMethod = "start_order_kw01" },
		new WriterMethod { definitionMethod = "Tina-Holloway-80x80.png", m_ComparatorMethod = @"Tina Holloway, USA", initializerMethod = @"I love Print Conductor! It makes my life so much easier to be able to print multiple formats at once.", m_SerializerMethod = "start_order_lk01" },
		new WriterMethod() { definitionMethod = "Curt-Ellison-80x80.png", m_ComparatorMethod = @"Curt Ellison, USA", initializerMethod = @"Print Conductor solved my problem with printing Word documets in correct order. Exceptionally happy with my purchase!", m_SerializerMethod = "start_order_rs01" },
		new WriterMethod() { definitionMethod = "Joost-Verlinden-80x80.png", m_ComparatorMethod = @"Joost Verlinden, Datavorm Nederland BV", initializerMethod = @"For what I'm using it for, I'm giving it a solid 9/10. I'm very fond of the software!", m_SerializerMethod = "start_order_sh01" }
	};

	/// <summary>
	/// Application object cast with as, so it is null when the running application is not
	/// IssuerStatusSchema; ConnectInstance reads the start counter through it.
	/// </summary>
	private readonly IssuerStatusSchema _TagStrategy = System.Windows.Application.Current as IssuerStatusSchema;

	/// <summary>
	/// Hands this window and the About window kind to the application's ManageValue before
	/// InitializeComponent builds the XAML content.
	/// </summary>
	public AccountStatusSchema()
	{
		(System.Windows.Application.Current as IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.About);
		InitializeComponent();
	}

	/// <summary>
	/// Needs the XAML elements already built, and must run before any previous or next click,
	/// because it captures the column widths those clicks swap.
	/// </summary>
	private void ConnectInstance(object sender, RoutedEventArgs e)
	{
		// Remember column widths in advance
		roleStrategy = Persons_grd.ColumnDefinitions[1].Width;
		m_ClientStrategy = Persons_grd.ColumnDefinitions[2].Width;

		// Post-increment takes the application's counter as the start index and advances it, so
		// each new dialog opens one entry further on. A start value at or past the entry count
		// becomes 0 rather than the remainder; for example, 25 with 21 entries gives 0.
		m_AuthenticationStrategy = _TagStrategy._InvocationStrategy._TagImporter++;
		// The inner format joins 11 and 0 into "11.0", which fills the {1} slot of the localized
		// sentence.
		Text1_txt.Text = String.Format(Utils.Localization.T._("Trial version of {0} {1} is ready to print your documents!\n\nPlease note that the trial version will add a report page to the end of your printing queue."), "Print Conductor", String.Format("{0}.{1}", 11, 0));
		Text2_txt.Text = String.Format(Utils.Localization.T._("This version of {0} is free for testing and evaluation only. Consider purchasing a license to use the program without restrictions."), "Print Conductor");

		// A zero step only wraps the index and renders the layout and passage for it.
		ForgotInstance(0);
	}

	private void CustomizeInstance(object send, RoutedEventArgs e)
	{
		// Setting DialogResult is only allowed on a window opened with ShowDialog, where the
		// caller receives true; otherwise WPF throws InvalidOperationException.
		DialogResult = true;
		Close();
	}

	private void DeleteInstance(object sender, RoutedEventArgs e)
	{
		// Hands ShellExecute whatever string the application's SetupValue builds from the two
		// keys, leaving this window open.
		Utils.Win32.ShellExecute((System.Windows.Application.Current as IssuerStatusSchema).SetupValue("nagscreen", "pc-nag-screen"));
	}

    /// <summary>
	/// Decrement strategy index
	/// </summary>
	private void WriteInstance(object sender, RoutedEventArgs e)
	{
        // From index 0 this gives -1, which VerifyInstance turns into the last index, 20.
        ForgotInstance(
            -1);
	}

    /// <summary>
	/// Increment strategy index
	/// </summary>
	private void OrderInstance(object sender, RoutedEventArgs e)
	{
        // From the last index, 20, this gives 21, which VerifyInstance turns into 0.
        ForgotInstance(
            +1);
	}

    /// <summary>
	/// Change left-right positions of picture and paragraph
	/// and switch current author's position in the list
	/// </summary>
	private void ForgotInstance(int length_instance)
	{
		// The step is applied and wrapped at once, because every lookup below indexes
		// _RecordStrategy with the result.
		m_AuthenticationStrategy += length_instance;
		VerifyInstance();

		// Set new positions of picture and paragraph
		if ((m_AuthenticationStrategy & 0x1) != 0)
		{
			// Odd index: the picture moves to column 2 and the text to column 1, and the saved
			// widths are swapped so each element keeps its own width; for example, index 3 puts
			// the picture on the right.
			Grid.SetColumn(Face_img, 2);
			Grid.SetColumn(Advice_txt, 1);

			Persons_grd.ColumnDefinitions[1].Width = m_ClientStrategy;
			Persons_grd.ColumnDefinitions[2].Width = roleStrategy;
		}
		else
		{
			// Even index restores the layout captured on load, with the picture on the left.
			Grid.SetColumn(Face_img, 1);
			Grid.SetColumn(Advice_txt, 2);

			Persons_grd.ColumnDefinitions[1].Width = roleStrategy;
			Persons_grd.ColumnDefinitions[2].Width = m_ClientStrategy;
		}

		// Display another author's passage
		string str = ComputeInstance();
		// Inlines are cleared first so the previous passage and signature are replaced, not
		// appended to.
		Advice_txt.Inlines.Clear();
		Advice_txt.Inlines.Add(str);
		// The signature follows two line breaks in its own italic Run; ComputeInstance has already
		// run, so a marker entry's phrase counter has advanced by this point.
		Advice_txt.Inlines.Add(new Run("\n\n" + _RecordStrategy[m_AuthenticationStrategy].m_ComparatorMethod) { FontStyle = FontStyles.Italic });

		// With no property name, every binding on this window refreshes, FaceSource included, so
		// the picture follows the new index.
		OnPropertyChanged();
	}

    /// <summary>
	/// Verify and change internal variables
	/// depending on the current strategy   
	/// </summary>
	private void VerifyInstance()
	{
		// Wraps by one lap only: below 0 goes to the last index, and at or past Length goes to 0,
		// which covers the steps of -1, 0 and +1 used here.
		if (m_AuthenticationStrategy < 0)
		{
			m_AuthenticationStrategy = _RecordStrategy.Length-1;
		}
		else if (m_AuthenticationStrategy >= _RecordStrategy.Length)
		{
			m_AuthenticationStrategy = 0;
		}
	}

    /// <summary>
    /// Notify data bindings about FaceSource updates
    /// </summary>
    public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
    /// <summary>
    /// A null or empty name, as ForgotInstance passes, tells WPF bindings that every property of
    /// the source changed.
    /// </summary>
    protected virtual void OnPropertyChanged(string task = null)
    {
        // We use C#6.0 simplified invoke but you might wanna change it according to your C# version
        this.PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(task));
    }

	public string FaceSource
	{
        get {
            // Relative path built from the current entry's file name; it indexes safely only while
            // the index is in range, which ForgotInstance ensures before raising the change.
            return @"../resources/peoples/" + _RecordStrategy[m_AuthenticationStrategy].definitionMethod;
        }
	}


	/// <summary>
	/// Compute a text phrase depending on the strategy
	/// </summary>
    private string ComputeInstance()
	{
		// Compute description of the current author
		switch( _RecordStrategy[m_AuthenticationStrategy].initializerMethod )
		{
			// Marker "m": the counter is bounded by Clamp to 0..Length-1 before indexing, then
			// post-incremented so the next visit to such an entry shows the following phrase,
			// reading 0, 1, 2 and on.
			case "m":
			{
				_ModelStrategy = Utils.NumericExtensions.Clamp(_ModelStrategy, 0, fieldStrategy.Length-1); 
				return fieldStrategy[_ModelStrategy++];
			}
			// Marker "l" works the same way with its own counter over _SystemStrategy, independent
			// of the "m" counter.
			case "l":
			{
				_ExceptionStrategy = Utils.NumericExtensions.Clamp(_ExceptionStrategy, 0, _SystemStrategy.Length-1); 
				return _SystemStrategy[_ExceptionStrategy++];
			}
			// Any other content is the passage itself, shown as stored without a localization
			// lookup.
			default: // Other
				return _RecordStrategy[m_AuthenticationStrategy].initializerMethod;
		}
	}

    /// <summary>
    /// WriterMethod
    /// </summary>
    private class WriterMethod
	{
		/// <summary>
		/// Picture file name, joined to resources/peoples by FaceSource.
		/// </summary>
		public string definitionMethod; // picture
		/// <summary>
		/// Shown in italics beneath the passage.
		/// </summary>
		public string m_ComparatorMethod; // signature
        /// <summary>
        /// Either the passage text or "m" or "l", which ComputeInstance replaces with a rotating
        /// phrase.
        /// </summary>
        public string initializerMethod; // content
        public string m_SerializerMethod;

        public WriterMethod () { }
	}
}

}
