/*
 * Defines the Back and Next routed commands, owned by ItemSeparateSettings_Dialog and bound to the
 * Left and Right arrow keys. The static constructor creates both commands before either property
 * is first read.
 */
using System.Windows.Input;

namespace PrintConductor
{
    public class ItemSeparateSettings_Dialog_Commands
    {
        
        static ItemSeparateSettings_Dialog_Commands()
        {
            Back = new RoutedCommand("Back", typeof(ItemSeparateSettings_Dialog));
            Back.InputGestures.Add(new KeyGesture(System.Windows.Input.Key.Left));
            Next = new RoutedCommand("Next", typeof(ItemSeparateSettings_Dialog));
            Next.InputGestures.Add(new KeyGesture(System.Windows.Input.Key.Right));
        }

        public static RoutedCommand Back { get; set; }
        public static RoutedCommand Next { get; set; }
    }
}
