/*
 * Holds a WPF ListView together with a function that turns an item of type T into text, a
 * DispatcherTimer and a prefix string, and declares handlers whose signatures fit a text-input
 * event and a plain EventHandler. T must be a reference type. A nested serializable class keeps
 * one shared instance and one static conversion delegate for each T.
 */
using System;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using PrintConductor.Specifications;
using Utils;
using Utils.Consumers;
using Utils.Controls;

namespace PrintConductor.Pools
{
    public class RecordModel<T> where T : class
    {
        private readonly ListView m_ListView;
        private readonly Func<T, string> m_ItemText;
        private readonly DispatcherTimer m_Timer;
        private string m_Prefix;

        /// <summary>
        /// A static constructor runs once per closed generic type, so RecordModel&lt;A&gt; and
        /// RecordModel&lt;B&gt; each call ConnectImporter before their own first use.
        /// </summary>
        static RecordModel()
        {
            TestThreadConsumer.ConnectImporter();
        }

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public RecordModel(ListView listView, Func<T, string> itemText)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void InstantiateContext(object v, TextCompositionEventArgs map)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]public void TestContext()
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private void RateContext(object init, EventArgs selection)
    	{
    	}

    	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]private bool SelectContext(T item)
    	{
    		return true;
    	}

        [Serializable]
        private sealed class ModelTagMessage
        {
            public static readonly RecordModel<T>.ModelTagMessage _PredicateProxy;
            /// <summary>
            /// Public, static and writable, so every caller that uses the same T shares this one
            /// delegate.
            /// </summary>
            public static Func<object, T> paramProxy;

            /// <summary>
            /// Runs once per T, and the shared instance is created only after the three calls
            /// return in this order.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]static ModelTagMessage()
            {
                TestThreadConsumer.ConnectImporter();
                TestThreadConsumer.PopConnection();
                MessageTokenizer.PatchMessage();
                _PredicateProxy = new RecordModel<T>.ModelTagMessage();
            }

    		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]internal T PostConnection(object item)
    		{
    			return default(T);
    		}
        }
    }
}
