namespace Utils.Messages
{
   /// <summary>
   /// Editable message text with policy operations; offsets and lengths refer to Text.
   /// </summary>
   public interface RecordMessage
   {
      string Text { get; }
      int PublishPolicy();
      int ForgotPolicy();
      void SortPolicy(int insert_INFOAt, int numivk);
      void Replace(int start, int length, string ReplaceWith);
      void CancelPolicy();
      void PopPolicy();
   }
}
