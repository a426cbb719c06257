using System;
using System.Runtime.Serialization;

namespace Fenmetia.Insight.Configuration {
	/// <summary>
	/// An exception defined for use within Insight.
	/// </summary>
	[Serializable()]
	public class InsightException : System.ApplicationException {
		/// <summary>
		/// Initializes a new instance of the <see cref="InsightException"/> class.
		/// </summary>
		public InsightException() : base() { }

		/// <summary>
		/// Initializes a new instance of the <see cref="InsightException"/> class.
		/// </summary>
		/// <param name="info">The <see cref="T:System.Runtime.Serialization.SerializationInfo"/> that holds the serialized object data about the exception being thrown.</param>
		/// <param name="context">The <see cref="T:System.Runtime.Serialization.StreamingContext"/> that contains contextual information about the source or destination.</param>
		protected InsightException( SerializationInfo info, StreamingContext context ) : base( info, context ) { }

		/// <summary>
		/// Initializes a new instance of the <see cref="InsightException"/> class.
		/// </summary>
		/// <param name="message">A message that describes the error.</param>
		public InsightException( string message ) : base( message ) { }

		/// <summary>
		/// Initializes a new instance of the <see cref="InsightException"/> class.
		/// </summary>
		/// <param name="message">A message that describes the error.</param>
		/// <param name="innerException">The inner exception.</param>
		public InsightException( string message, Exception innerException ) : base( message, innerException ) { }
	}
}
