using System;
using System.Linq;

namespace Fenmetia.Insight.Configuration {
	/// <summary>
	/// Provides a mechanism to store a collection of values providing intellisense.
	/// </summary>
	[AttributeUsage( AttributeTargets.Property )]
	public sealed class IntellisenseValues : Attribute {
		private string[] _Values;

		/// <summary>
		/// Gets or sets the intellisense values.
		/// </summary>
		/// <value>The intellisense values.</value>
		public string[] Values {
			get {
				return _Values;
			}
			set {
				_Values = value;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="IntellisenseValues"/> class.
		/// </summary>
		/// <param name="values">The intellisense values.</param>
		public IntellisenseValues( params string[] values ) {
			// An empty array is replaced by one single-space entry, so Values is never empty after
			// construction; a null array throws from Count.
			if( values.Count() > 0 )
				Values = values;
			else
				Values = new string[] { " " };
		}
	}
}
