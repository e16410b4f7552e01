/*
 * Runs a trial reminder window that shows one rotating entry at a time: a portrait, a text and an
 * italic caption, stepped forward and back by button handlers. On load it saves the two grid
 * column widths, takes a starting entry from a counter on the application object and fills the
 * trial texts. Every change of entry goes through CancelProperty, which wraps the index, mirrors
 * the layout for odd indexes, fills the text and raises PropertyChanged so the FaceSource binding
 * reloads the image. Entries whose text is a one-letter marker take their text from one of two tip
 * lists instead.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;
using Utils;
using PrintConductor.Common;
using PrintConductor.Visitors;

namespace PrintConductor.Dictionaries
{
	public partial class PublisherContainerDic : Window, INotifyPropertyChanged
	{
		#region Data
		/// <summary>
		/// Index of the current entry in _SingletonComparator; CancelProperty wraps it through
		/// PostProperty before any lookup.
		/// </summary>
		int baseComparator;
		/// <summary>
		/// Next position in the first tip list; each use advances it, and the clamp in SortProperty
		/// holds it at the last tip once the list is used up.
		/// </summary>
		int m_IssuerComparator;
		/// <summary>
		/// Same cursor for the second tip list.
		/// </summary>
		int exceptionComparator;
		/// <summary>
		/// Width of grid column 1 as loaded, kept so CancelProperty can swap the two columns
		/// repeatedly without losing either value.
		/// </summary>
		GridLength _AlgoComparator;
		/// <summary>
		/// Width of grid column 2 as loaded, the counterpart of _AlgoComparator.
		/// </summary>
		GridLength propertyComparator;
		
		/// <summary>
		/// Tips shown for entries whose text is the marker "m"; the strings are translated once,
		/// when the static fields are initialized, not on each display.
		/// </summary>
		static readonly string[] _UtilsComparator = {
			Localization.T._("I believe that one day \"Print Conductor\" will be synonymous with \"printing automation\" in office environment."),
			Localization.T._("Print Conductor is a combination of powerful printing core and intuitive modern graphics interface. Anybody can start printing documents with just 3 mouse clicks!"),
			Localization.T._("Print Conductor can print files in 78 formats, including PDFs, Microsoft Word and Excel files, AutoCAD and SolidWorks drawings, JPEG, TIFF and PNG image files and many more!"),
			Localization.T._("Printing Microsoft Outlook messages with attached documents is easy. For example, John Smith managed to print 6000 messages in one printing session using Print Conductor!"),
			Localization.T._("Print Conductor can now collate printed file copies and print in both simplex and duplex mode."),
			Localization.T._("Print Conductor can choose a paper source by PDF page size or fit a document page to paper sheet size!")
		};
		
		/// <summary>
		/// Tips shown for entries whose text is the marker "l", translated the same way.
		/// </summary>
		static readonly string[] authenticationComparator = {
			Localization.T._("The new powerful PDF processing component raises Print Conductor to new levels of PDF file printing quality!"),
			Localization.T._("Print Conductor can predict the amount of paper required to print a list of documents!"),
			Localization.T._("With Print Conductor, you can now print PDF Portfolio files and automatically check digital certificates used for PDF signing!"),
			Localization.T._("Printing documents from ZIP and RAR archives is now featured in Print Conductor!"),
			Localization.T._("Printing an entire document, or a specific page range, is now possible with Print Conductor!"),
			Localization.T._("Software developer can take advantage of Print Conductor's API.")
		};
		
		/// <summary>
		/// The 21 entries the window rotates through; PostProperty wraps the index at this array's
		/// length.
		/// </summary>
		static readonly FactoryContainerDic[] _SingletonComparator = {
			new FactoryContainerDic {
				// A text of "m" or "l" is never displayed as is: SortProperty replaces it with the
				// next tip from the matching list.
				m_InstanceBase = "Peter-avatar-160x160.png",
				statusBase = "Peter Hale, zenbeZo SIA",
				m_InterceptorBase = "m",
				_CodeBase = "start_order_bm01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Victor-avatar-80x80.png",
				statusBase = "Victor Lane, zenbeZo SIA",
				m_InterceptorBase = "l",
				_CodeBase = "start_order_jl01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Paul-Renard-avatar-80x80.png",
				statusBase = "Paul Renard, Northfield Daycare Centre, Canada",
				m_InterceptorBase = "Print Conductor is a real time saver! It prints all my handouts in kits ready to be given to our meeting participants. No assembly required!",
				_CodeBase = "start_order_bl01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Tom-Archer-avatar-80x80.png",
				statusBase = "Tom Archer, The Sylevik Group, UK",
				m_InterceptorBase = "I work with printing solutions everyday and have found this product and the support to be excellent. Print Conductor really does make the batch printing of multiple documents so simple!",
				_CodeBase = "start_order_by01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "R.J.-Lim-avatar-80x80.png",
				statusBase = "R.J. Lim, Orchid Advisory, Malaysia",
				m_InterceptorBase = "Your customers service is EXCELLENT – I received prompt replies, patience and understanding from you all and more importantly. You all went the extra mile to assist me with my need!",
				_CodeBase = "start_order_ke01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Marco-Bellini-avatar-80x80.png",
				statusBase = "Marco Bellini, Italy",
				m_InterceptorBase = "Print Conductor has done a great job, and allowed me to print quickly all files, of different types: html, jpg, pdf and so on; all at once. Customer support service is also excellent!",
				_CodeBase = "start_order_cg01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Ana-Torres-avatar-80x80.png",
				statusBase = "Ana Torres, AP Manager in Hogar Retail, Mexico",
				m_InterceptorBase = "I found Print Conductor as a great saving-time tool, this will be part of my growing process in this phase in Hogar Retail.",
				_CodeBase = "start_order_kp01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Diego-Sanchez-avatar-80x80.png",
				statusBase = "Diego Sánchez, Argentina",
				m_InterceptorBase = "I always use Print Conductor and finally lose no time opening files one by one to print. Thanks for this Great Program and for your help!",
				_CodeBase = "start_order_mr01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Neil-Carter-avatar-80x80.png",
				statusBase = "Neil Carter, www.carter-translations.example",
				m_InterceptorBase = "Print Conductor makes it a breeze for me to print a bunch of customer invoices. I just add the folder containing the invoices and start it chugging along.",
				_CodeBase = "start_order_sp01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Klaus-Weber-avatar-80x80.png",
				statusBase = "K. Weber, Fire Station, NRW, Germany",
				m_InterceptorBase = "In addition to high-quality software products, zenbeZo company has top-class customer service. I would definitely recommend it!",
				_CodeBase = "start_order_lm01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Nadia Haddad-avatar-80x80.png",
				statusBase = "Nadia Haddad, Cedar Group, Lebanon",
				m_InterceptorBase = "I like your application. I use it once or twice per month!",
				_CodeBase = "start_order_mb01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Jane Porter-avatar-80x80.png",
				statusBase = "Jane Porter, Hollis && Grant, USA",
				m_InterceptorBase = "Your software is a GODSEND! I recommend it to everyone.",
				_CodeBase = "start_order_ld01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Gary Fields-avatar-80x80.png",
				statusBase = "Gary Fields, Prairie Energy,  USA",
				m_InterceptorBase = "Huge timesaver – keeps getting better with every new release. Thank you!",
				_CodeBase = "start_order_my01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Jan Peeters-avatar-80x80.png",
				statusBase = "Jan Peeters, QuaveDor BVBA, Belgium",
				m_InterceptorBase = "I'm already using Print Conductor for a couple of years and it has already saved me a lot of time!",
				_CodeBase = "start_order_wv01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Dan-Whitaker-avatar-80x80.png",
				statusBase = "Dan Whitaker, USA",
				m_InterceptorBase = "Print Conductor is really awesome tool that gives me a lot more options for management of PDF and other document production. One of the best things I like about Print Conductor is the amazing customer support and constant innovation. I've asked for several modifications/features that don't come with the initial set-up, and was pleasantly surprised how quickly I was instructed on how to add the new feature. I'm clearly a fan!",
				_CodeBase = "start_order_lb01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Eric-Dalton-80x80.png",
				statusBase = "Eric Dalton, USA",
				m_InterceptorBase = "I would describe Print Conductor as the Ultimate Office Print Utility, especially if an office is working with printing many separate documents. It has become a core part of printing for me.",
				_CodeBase = "start_order_af01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Linda-Hayes-80x80.png",
				statusBase = "Linda Hayes, Green Valley Nurseries, USA",
				m_InterceptorBase = "Without Print Conductor, it would take up too much of my time just to print the documents. You have really saved my sanity during our busy Spring season!",
				_CodeBase = "start_order_dm01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Scott-Miller-80x80.png",
				statusBase = "Scott Miller, Lakeside Industrial Corp., USA",
				m_InterceptorBase = "It is truly a pleasure to correspond with a company such as yours that is so responsive and accommodating!",
				_CodeBase = "start_order_kw01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Carol-Jensen-80x80.png",
				statusBase = "Carol Jensen, USA",
				m_InterceptorBase = "I love Print Conductor! It makes my life so much easier to be able to print multiple formats at once.",
				_CodeBase = "start_order_lk01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Alan-Brooks-80x80.png",
				statusBase = "Alan Brooks, USA",
				m_InterceptorBase = "Print Conductor solved my problem with printing Word documets in correct order. Exceptionally happy with my purchase!",
				_CodeBase = "start_order_rs01",
			},
			new FactoryContainerDic {
				m_InstanceBase = "Pieter-Smit-80x80.png",
				statusBase = "Pieter Smit, Datawerk, Netherlands",
				m_InterceptorBase = "For what I'm using it for, I'm giving it a solid 9/10. I'm very fond of the software!",
				_CodeBase = "start_order_sh01",
			},
		};
		
		public event PropertyChangedEventHandler PropertyChanged;
		
		/// <summary>
		/// CancelProperty passes null, which WPF bindings treat as a change of every property, so
		/// FaceSource is read again.
		/// </summary>
		protected virtual void OnPropertyChanged (string task = null)
		{
			if (PropertyChanged != null)
				PropertyChanged (this, new PropertyChangedEventArgs (task));
		}

		/// <summary>
		/// Relative path of the current entry's portrait; an index outside the array would throw
		/// IndexOutOfRangeException, so notifications are raised only after PostProperty has
		/// wrapped it.
		/// </summary>
		public string FaceSource {
			get { return "../resources/peoples/" + _SingletonComparator[baseComparator].m_InstanceBase; }
		}
		#endregion
		
		/// <summary>
		/// Application object, which holds the counter that picks each window's first entry.
		/// </summary>
		readonly RequestModelVisitor _WatcherComparator = Application.Current as RequestModelVisitor;
		
		public PublisherContainerDic ()
		{
			(Application.Current as RequestModelVisitor).CancelUtils (this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog2_NoIcon);
			InitializeComponent ();
		}
		
		/// <summary>
		/// Load-time setup. Widths are saved here because CancelProperty reuses them; the shared
		/// counter is read before being incremented, so one window starts at, say, 0 and the next
		/// at 1. A counter beyond the array, such as 25 with 21 entries, is reset to 0 by
		/// PostProperty, not reduced by modulo.
		/// </summary>
		void ChangeProperty (object sender, RoutedEventArgs e)
		{
			_AlgoComparator = Persons_grd.ColumnDefinitions[1].Width;
			propertyComparator = Persons_grd.ColumnDefinitions[2].Width;
			baseComparator = _WatcherComparator.m_RoleComparator.m_WatcherModel++;
			// The version is formatted from the constants 11 and 0, giving "11.0".
			Text1_txt.Text = string.Format (Localization.T._ ("Trial version of {0} {1} is ready to print your documents!\n\nPlease note that the trial version will add a report page to the end of your printing queue."),
			                                 "Print Conductor", string.Format ("{0}.{1}", 11, 0));
			Text2_txt.Text = string.Format (Localization.T._ ("This version of {0} is free for testing and evaluation only. Consider purchasing a license to use the program without restrictions."), "Print Conductor");
			// Shows the starting entry without a step, after the widths above are saved.
			CancelProperty (0);
		}

		/// <summary>
		/// Setting DialogResult requires the window to have been shown with ShowDialog.
		/// </summary>
		void VerifyProperty (object sender, RoutedEventArgs e)
		{
			DialogResult = true;
			Close ();
		}

		void UpdateProperty (object sender, RoutedEventArgs e)
		{
			// Opens with the shell the string IncludeProperty builds from these two tags; the
			// window stays open.
			Win32.ShellExecute ((Application.Current as RequestModelVisitor).IncludeProperty ("nagscreen", "pc-nag-screen"));
		}

		/// <summary>
		/// Steps back one entry; from index 0 PostProperty wraps to the last, 20.
		/// </summary>
		void InitProperty (object sender, RoutedEventArgs e)
		{
			CancelProperty (-1);

		}
		
		/// <summary>
		/// Steps forward one entry; from 20 it wraps to 0.
		/// </summary>
		void CalculateProperty (object sender, RoutedEventArgs e)
		{
			CancelProperty (+1);
		}
		
		/// <summary>
		/// The index is wrapped first because layout, text and the FaceSource notification all read
		/// it.
		/// </summary>
		void CancelProperty (int position_var1)
		{
			baseComparator += position_var1;
			PostProperty();
			// Odd indexes mirror the layout: portrait in column 2, text in column 1, with the
			// saved widths swapped to follow them. Index 3 puts the portrait on the right, index 4
			// back on the left.
			if ((this.baseComparator & 1) != 0) {
				Grid.SetColumn (Face_img, 2);
				Grid.SetColumn (Advice_txt, 1);
				Persons_grd.ColumnDefinitions[1].Width = propertyComparator;
				Persons_grd.ColumnDefinitions[2].Width = _AlgoComparator;
			} else {
				Grid.SetColumn (Face_img, 1);
				Grid.SetColumn (Advice_txt, 2);
				Persons_grd.ColumnDefinitions[1].Width = _AlgoComparator;
				Persons_grd.ColumnDefinitions[2].Width = propertyComparator;
			}
			// Inlines are cleared so steps don't accumulate; the text comes first, then a blank
			// line and the caption in italics.
			string _IssuerComparator = SortProperty();
			Advice_txt.Inlines.Clear();
			Advice_txt.Inlines.Add (_IssuerComparator);
			Advice_txt.Inlines.Add (new Run ("\n\n" + _SingletonComparator[baseComparator].statusBase) { FontStyle = FontStyles.Italic });
			OnPropertyChanged (null);
		}
		
		/// <summary>
		/// Undoes a one-step overrun only: -1 becomes the last index and any value at or above the
		/// length becomes 0.
		/// </summary>
		void PostProperty()
		{
			if (baseComparator < 0) {
				this.baseComparator = _SingletonComparator.Length - 1;
			} else if (baseComparator >= _SingletonComparator.Length) {
				this.baseComparator = 0;
			}
		}
		
		/// <summary>
		/// Clamping before the read keeps the cursor in the list: with six tips it runs 0 to 5 and
		/// then stays at 5, so the last tip repeats.
		/// </summary>
		string SortProperty()
		{
			string advice = _SingletonComparator[baseComparator].m_InterceptorBase;
			if (advice == "m") {
				m_IssuerComparator = NumericExtensions.Clamp (m_IssuerComparator, 0, _UtilsComparator.Length - 1);
				return _UtilsComparator[m_IssuerComparator++];
			}
			if (advice == "l") {
				exceptionComparator = NumericExtensions.Clamp (exceptionComparator, 0, authenticationComparator.Length - 1);
				return authenticationComparator[exceptionComparator++];
			}
			return advice;
		}
		
		/// <summary>
		/// One entry: portrait file name under the people resource folder, caption shown in
		/// italics, and the text or tip marker.
		/// </summary>
		class FactoryContainerDic
		{
			public string m_InstanceBase;
			public string statusBase;
			public string m_InterceptorBase;
			public string _CodeBase;
		}
	}
}
