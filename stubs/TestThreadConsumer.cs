// Stand-in for one of the obfuscator's runtime hooks, built into FCUtils; its two methods do
// nothing. The static constructors of many classes of FCUtils and of the app call ConnectImporter
// before the class is first used, some methods PopConnection. The runtime would prepare its hidden
// strings and checks; nothing here is hidden or decoded, so there is nothing for it to prepare.
// Public, so that the app's classes reach the same hook.
namespace Utils.Consumers
{
	public static class TestThreadConsumer
	{
		public static void ConnectImporter()
		{
		}

		public static void PopConnection()
		{
		}
	}
}
