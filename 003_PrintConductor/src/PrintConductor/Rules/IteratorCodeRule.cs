/*
 * Equality comparer that treats two EventBroadcaster rows as the same when Name, Type, Size, Date
 * and Path all match, with two nulls equal and a single null unequal.
 */
using System;
using System.Collections.Generic;
using System.Runtime.ConstrainedExecution;
using System.Security.Cryptography;
using PrintConductor.Records;

namespace PrintConductor.Rules
{
    internal class IteratorCodeRule : IEqualityComparer<EventBroadcaster>
    {
        public bool Equals(EventBroadcaster? reference, EventBroadcaster? token)
        {
            if (reference == null && token == null)
                return true;

            if (reference == null || token == null)
                return false;

            if (reference.Name == token.Name &&
                reference.Type == token.Type &&
                reference.Size == token.Size &&
                reference.Date == token.Date &&
                reference.Path == token.Path)
                return true;

            return false;
        }

        public int GetHashCode(EventBroadcaster config)
        {
            // Truncates the long to int in the default unchecked context, e.g. 4294967297 becomes
            // 1; a null config throws NullReferenceException.
            return (int)config.testsBroadcaster;
        }
    }
}
