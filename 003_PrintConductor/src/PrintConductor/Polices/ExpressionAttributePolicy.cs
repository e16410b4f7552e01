using TaskProcessor.Communicator;
using Utils;

using Linq = System.Linq;
using utils2 = Utils;

namespace PrintConductor.Polices
{
   using Authentication;
   using Specifications;
   using Strategies;
   using States;
   using RC = global::Utils.RC;
   using IniFile = global::Utils.IniFile;
   using ProcId = global::Utils.ProcId;
   using Visitors;

   public partial class ExpressionAttributePolicy : Printer
   {
      #region NamespaceUtility ShortAttribute
      /// <inheritdocs />
      public override bool Setup(string spec, XmlLogger token, out string consumer, bool iscust2)
      {
         // Setup always reports success with a fixed status text; the inputs are not examined.
         consumer = "No error";
         return true;
      }

      #endregion

      #region DataCLSMessage JavaScript
      /// <inheritdocs />
      public override void Cleanup()
      {
      }


      /// <inheritdocs />
      protected override bool IsCancelling()
      {
         // Always true, so any base-class logic that checks this sees a cancel in progress.
         return true;
      }


      /// <inheritdocs />
      protected override void OnWaitForTL()
      {
      }


      /// <inheritdocs />
      protected override void OnAbnormalExit(RC key, string selection)
      {
      }
      #endregion

      #region LinqAssembly BinaryFormatter
      public override RC PrintFile(FileSource param, PrintFileParam visitor)
      {
         // Returns Ok without printing anything.
         return RC.Ok;
      }

      public override RC ConvertFileUsingExternalSettings(FileSource reference, string counter, FileType serv, IniFile item2, out IniFile counter3)
      {
         // The out settings are null even though Ok is returned; callers must null-check before
         // use.
         counter3 = null;

         return RC.Ok;
      }

      /// <inheritdocs />
      protected override void OnCallback(string def)
      {
      }

      public override RC GetFileMetadata(string key, in System.Collections.Generic.List<string> srcPwd, string filter, out System.Collections.Generic.Dictionary<string, string> cfg2, bool asset3open)
      {
         // Metadata is null on Ok; callers must not assume a dictionary.
         cfg2 = null;
         return RC.Ok;
      }

      public override RC GetAttachments(string config, string token, out System.Collections.Generic.List<Utils.Archive.Entry> helper, in System.Collections.Generic.List<string> srcPwd)
      {
         // The attachment list is null rather than empty on Ok.
         helper = null;
          
          return RC.Ok;
      }

      public override RC GetAttachmentCount(string ident, string map, out int state, in System.Collections.Generic.List<string> srcPwd)
      {
         // Reports zero attachments with Ok.
         state = 0;

         return RC.Ok;
      }

      /// <inheritdocs />
      public override RC GetPagesCount(string last, string visitor, out int temp, bool iscont2, bool hasinit3,
                                       System.Collections.Generic.List<string> token4)
      {
         // Reports zero pages with Ok, so per-page totals computed from it stay zero.
         temp = 0;

         return RC.Ok;
      }


      /// <inheritdocs />
      public override RC GetColorBWPagesCount(string last, string counter, out int consumer, out int pred2,
                                              out int param3, bool applyord4, System.Collections.Generic.List<string> v5)
      {
         // Colour, black-and-white and the third count are all zero on Ok.
         consumer = 0;
         pred2 = 0;
         param3 = 0;

         return RC.Ok;
      }


      /// <inheritdocs />
      /// <param name="task">The task.</param>
      protected override void OnFillLoadingSettings(IniFile task)
      {
      }
      #endregion

      /// <summary>
      /// Always null; callers must handle the absence of a profile.
      /// </summary>
      internal Tp_PrinterProfile SelectAttribute() => null;

      internal RC DeleteAttribute(string config)
      {
         return RC.Ok;
      }
   }
}
