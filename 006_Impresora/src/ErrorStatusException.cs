/*
 * Exception type whose constructors each pass their arguments unchanged to the matching Exception
 * constructor.
 */
using System;

namespace Impresora
{
    [Serializable]
    public class ErrorStatusException : Exception {
        public ErrorStatusException() {
        }

        public ErrorStatusException (string message) : base(message) {
        }

        public ErrorStatusException(string message, Exception inner) : base(message, inner) {
        }

        /// <summary>
        /// Runs when a serialized instance is deserialized, and the base constructor restores its
        /// stored state from info.
        /// </summary>
        protected ErrorStatusException (
            System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context) : base(info, context) {
        }
    }
}
