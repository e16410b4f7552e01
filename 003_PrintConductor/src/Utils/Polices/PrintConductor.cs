/*
 * Three types wrap WPF text handling: Rule is built from a TextBox, IssuerCandidateAuth from a
 * RichTextBox with a TextRange field, and PrototypeProxyExpression is an IValueConverter for data
 * bindings. Each class has a static constructor that calls IssuerHelperRecord.RunProperty, so that
 * call finishes before the type is first used. As written, the value-returning members return
 * their type's default, and the constructors and void methods have empty bodies.
 */
using System;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;

using PrintConductor.Resolver;

using Utils.Records;

namespace Utils.Polices {
    internal static class WorkerPolicy {
        /// <summary>
        /// The runtime runs a static constructor at most once per application domain, so
        /// RunProperty is invoked once through this type.
        /// </summary>
        static WorkerPolicy() => IssuerHelperRecord.RunProperty();
    }
}

namespace PrintConductor.Structs {
    public class Rule : AttributeValueResolver {
        private TextBox textBox;

        /// <summary>
        /// NoInlining keeps each member as a separate call that the JIT never merges into its
        /// caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Rule(TextBox textBox) {
        }

        public string Text {
            // Returns default, which is null for string.
            [MethodImpl(MethodImplOptions.NoInlining)]
            get => default;
        }

        /// <summary>
        /// SpecialName flags the method for tools and compilers; the body returns 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public int ComputeInterpreter() => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public int ResolveInterpreter() => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SortInterpreter() {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void PublishInterpreter() {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void RunInterpreter(int start, int length) {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, string ReplaceWith) {
        }

        /// <summary>
        /// Runs before the first instance is built, so RunProperty finishes before the instance
        /// constructor body.
        /// </summary>
        static Rule() => IssuerHelperRecord.RunProperty();

    }
}
namespace PrintConductor.Authentication {
    public class IssuerCandidateAuth : AttributeValueResolver {
        private RichTextBox richTextBox;

        private TextRange textRange;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public IssuerCandidateAuth(RichTextBox richTextBox) {
        }

        public string Text {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get => default;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public int ComputeInterpreter() => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        [SpecialName]
        public int ResolveInterpreter() => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SortInterpreter() {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void PublishInterpreter() {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void RunInterpreter(int start, int length) {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ManageAttr(object sender, RoutedEventArgs e) {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace(int start, int length, string ReplaceWith) {
        }

        /// <summary>
        /// Returns default, which is null for the TextPointer class.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static TextPointer SetupAttr(TextPointer pointer, int offset) => default;

        /// <summary>
        /// Returns 0 for any pair of pointers.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static int CalculateAttr(TextPointer start, TextPointer end) => default;

        static IssuerCandidateAuth() => IssuerHelperRecord.RunProperty();

    }
}
namespace PrintConductor.Expressions {
    public class PrototypeProxyExpression : IValueConverter {
        /// <summary>
        /// Implemented explicitly, so it is reachable only through an IValueConverter reference,
        /// which is how WPF bindings call it; it returns null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture) => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => default;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public PrototypeProxyExpression() {
        }

        static PrototypeProxyExpression() => IssuerHelperRecord.RunProperty();

    }
}
