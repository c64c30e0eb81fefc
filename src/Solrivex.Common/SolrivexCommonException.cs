using System;

namespace Solrivex.Common
{
    /// <summary>
    /// Lets the exception cross AppDomain or remoting boundaries. Subclasses must repeat this
    /// attribute, because it is not inherited.
    /// </summary>
    [Serializable()]
    public class SolrivexCommonException : ApplicationException
    {
        public SolrivexCommonException() : base() { }
        public SolrivexCommonException(string message) : base(message) { }

        // Creates an exception with a message and a reference
        // to the inner exception that is the cause of this exception. 
        public SolrivexCommonException(string message, System.Exception inner) : base(message, inner) { }

        // This constructor is needed for serialization. 
        protected SolrivexCommonException(System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context)
            : base(info, context) { }
    }
}
