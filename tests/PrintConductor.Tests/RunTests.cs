using System.Runtime.Serialization;
using Utils;
using Xunit;

namespace PrintConductor.Tests
{
  public class RunTests
  {
    // Made without its constructor, which reads the app's main window.
    static T Make<T>() => (T)FormatterServices.GetUninitializedObject(typeof(T));

    [Fact]
    public void OnlyFileRowsARunCompletedArePrinted()
    {
      Assert.True(FileEntry.Status.Completed.IsPrinted(FileEntry.ListItemType.File));
      // A run marks the pause rows it passes Completed too.
      Assert.False(FileEntry.Status.Completed.IsPrinted(FileEntry.ListItemType.Pause));
      Assert.False(FileEntry.Status.Error.IsPrinted(FileEntry.ListItemType.File));
      Assert.False(FileEntry.Status.Waiting.IsPrinted(FileEntry.ListItemType.File));
    }

    [Fact]
    public void ARowsCopiesCountPerSetOnlyWhenTheyAreItsOwn()
    {
      var own = Make<FileEntry_SeparateSettings>();
      own.copies = 3;

      // Collated by set, 3 sets: copies seeded from the run's 3 stand once in each set.
      Assert.Equal(1, own.ToIniFile("params", 3).GetInt("params", "Copies", 0));
      Assert.Equal(3, own.ToIniFile("params", 2).GetInt("params", "Copies", 0));
      Assert.Equal(3, own.ToIniFile("params").GetInt("params", "Copies", 0));
    }
  }
}
