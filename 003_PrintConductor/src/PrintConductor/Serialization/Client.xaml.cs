/*
 * The other part of Visitor. It exposes print options as bindable properties: copies, collation,
 * paper sources, cover pages, duplex, scaling and zoom. It also declares PropertyChanged to
 * satisfy INotifyPropertyChanged. Each getter returns a constant (true, zero, null or the enum
 * default) and each setter discards its value, so a binding that writes and then reads back sees
 * the constant. OnPropertyChanged has an empty body, so nothing here raises PropertyChanged, and
 * bound views are not told about changes.
 */
using System.ComponentModel;
using System.Windows;
using PrintConductor;
using PrintConductor.Managers;
using Utils.Consumers;

using Utils.Controls;

namespace PrintConductor.Serialization
{
    public partial class Visitor: INotifyPropertyChanged
    {
        #region Events and Delegates (1) 

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion Events and Delegates 

        #region Properties (16) 

        /// <summary>
        /// Reads true no matter what was last assigned.
        /// </summary>
        public bool IsModified
        {
            get
            {
                return true;
            }
            set {  }
        }

        public string CurrentPreset
        {
            get
            {
                return null;
            }
        }

        public int Copies
        {
            get
            {
                int copies = 0;
                return copies;
            }
            set {  }
        }

        /// <summary>
        /// Read-only, with no setter; it always returns 0.
        /// </summary>
        public int CopiesFromDevmode
        {
            get
            {
                int copiesFromDevmode = 0;
                return copiesFromDevmode;
            }
        }

        /// <summary>
        /// Setting false and then reading gives true, because the setter stores nothing.
        /// </summary>
        public bool CopiesAsInPrinter
        {
            get
            
            {
                var flags = true;
                return flags;
            }
            set {  }
               
        }


        /// <summary>
        /// Returns the enum's zero value through default, whichever member that is.
        /// </summary>
        public Utils.CollationMode Collate
        {
            get
            {
                var cr = default(Utils.CollationMode);
                return cr;
            }
            set {  }
        }

        public int PaperSourceForDocument
        {
            get
            {
                int paperSource = 0;
                return paperSource;
            }
            set{ }
        }

        public bool PrintCoverPage
        {
            get
            {
                var prefix = true;
                return prefix;
            }
            set {  }
               
        }

        /// <summary>
        /// Returns null, so a binding that shows the template name displays nothing.
        /// </summary>
        public string CoverPageTemplate
        {
            get
            {
                string con = null;
                return con;
            } set {  }
               
        }

        public int PaperSourceForCoversPage
        {
            get
            {
                int coverPaperSource = 0;
                return coverPaperSource;
            }
            set {  }
        }

        public bool PrintFolderCoverPage
        {
            get
            {
                var val = true;
                return val;
            }
            set
            {
                
            }
        }

        public string FolderCoverPageTemplate
        {
            get
            {
                string unitOfWork = null;
                return unitOfWork;
            }
            set
            {
                
            }
        }

        public int PaperSourceForFolderCover
        {
            get
            {
                int folderCoverPaperSource = 0;
                return folderCoverPaperSource;
            }
            set
            {
                
            }
        }

        /// <summary>
        /// Typed as int here, while the nested delegate in the handler part takes a
        /// Utils.DuplexMode.
        /// </summary>
        public int DuplexMode
        {
            get
            {
                int duplexMode = 0;
                return duplexMode;
            }
            set
            {
                
            }
        }

        public Utils.ScaleMode ScaleMode
        {
            get
            {
                var strategy = default(Utils.ScaleMode);
                return strategy;
            }
            set {  }
        }

        /// <summary>
        /// Returns 0 for any value set, so a bound percentage shows 0.
        /// </summary>
        public int ZoomPercent
        {
            get
            {
                int zoomPercent = 0;
                return zoomPercent;
            }
            set {  }
        }

        #endregion Properties 

        #region Methods (1) 

        // Protected Methods (1) 

        protected virtual void OnPropertyChanged(string propertyName = null)
        {
        }

        #endregion Methods 
    }
}
