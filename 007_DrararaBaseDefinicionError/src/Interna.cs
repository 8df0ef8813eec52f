/*
 * Serializable holder for an inner error's message and stack trace.
 */
using System.Runtime.Serialization;

namespace Drarara.Base.DefinicionError
{
    [DataContract]
    public class Interna
    {
        /// <summary>
        /// DataContractSerializer skips constructors when deserializing, so absent members come
        /// back null.
        /// </summary>
        public Interna()
        {
            Message = string.Empty;
            StackTrace = string.Empty;
        }

        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public string StackTrace { get; set; }
    }
}
