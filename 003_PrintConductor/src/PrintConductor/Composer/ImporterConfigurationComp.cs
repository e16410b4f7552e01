/*
 * Offers the same ErrorAdvisorRole members as the RichTextBox adapter, but over a plain WPF
 * TextBox that the constructor stores without building any range. Its text and count members
 * return null or 0, and its edit members leave the box as it is. The static constructor runs
 * PrepareWatcher and then DeleteWatcher once, before first use.
 */
using System;
using System.Windows.Controls;
using PrintConductor.Roles;

namespace PrintConductor.Composer
{


    public class ImporterConfigurationComp : ErrorAdvisorRole
    {

        private readonly TextBox m_ConverterStatus;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ImporterConfigurationComp(TextBox spec)
        {
            // There is no null check: a null TextBox is stored as given, and nothing here
            // dereferences it.
            this.m_ConverterStatus = spec;
        }

        /// <summary>
        /// Returns null rather than the box's Text.
        /// </summary>
        public string Text
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return null; }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int PublishConsumer()
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public int RunConsumer()
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void PrepareConsumer()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void InterruptConsumer()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static ImporterConfigurationComp()
        {
            Common.RepositoryConfiguration.PrepareWatcher();
            Common.RepositoryConfiguration.DeleteWatcher();
        }

        /// <summary>
        /// Ignores both version_v and connection_end.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void CollectConsumer(int version_v, int connection_end)
        {
        }

        /// <summary>
        /// Leaves the TextBox text unchanged for any start, length and ReplaceWith.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, String ReplaceWith)
        {
        }
    }
}
