using System;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using Utils.Measurement;

namespace PrintConductor.States
{
   using Authentication;
   using Polices;
   using Specifications;
   using Strategies;
   using Visitors;

   #pragma warning disable SS001
   public partial class SerializerResolverState : CustomDialogPickerBase
   {
      #region Public Members
       public SerializerResolverState()
      {
         // Loads the XAML content; it must run before any named element is touched.
         InitializeComponent();
      }

      /// <inheritdocs />
      public override void Deserialize(IniFile setup, string ivk, string control)
      {
      }


      /// <inheritdocs />
      public override void Serialize(IniFile asset, string caller, string helper)
      {
      }


      /// <inheritdocs />
      public override void UpdateData(ActualData res)
      {
      }


      /// <inheritdocs />
      public override string Title => "Test";
      /// <inheritdocs />
      public override FontWeight TitleFontWeight => FontWeight.FromOpenTypeWeight(300);

      /// <summary>
      /// The four Show* flags always read true; assignments are discarded, so values restored from
      /// settings have no effect.
      /// </summary>
      public bool ShowPreviewPane
      {
         get { return true;}
         set {}
      }

      public bool ShowPageNumber
      {
         get { return true;}
         set {}
      }
      public bool ShowPageSize
      {
         get { return true;}
         set {}
      }
      public bool ShowAttachmentList
      {
         get { return true;}
         set {}
      }

      /// <summary>
      /// Auto-property; unlike the Show* flags, it keeps the value assigned.
      /// </summary>
      public Unit Unit
      {
         get ;
         set ;
      }
      #endregion

      #region Private Methods

      private void AwakeContext(Tuple<Unit, string> setup)
      {
      }
      #endregion

   }
}
