namespace PrintConductor
{
    /// <summary>
    /// Drag-and-drop reordering of the file list: one dragged row, the entry and the index it was
    /// taken from (MainWindow.draggedItems).
    /// </summary>
    public static class DragDropHelper
    {
        public class DragItem
        {
            public FileEntry Entry;
            public int Index;
        }
    }
}
