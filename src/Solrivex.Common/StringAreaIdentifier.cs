/*
 * Pairs a start token with the delimiter that ends the area it opens. The constructor assigns
 * through the properties, so null for either one throws at construction as well.
 */
using System;

namespace Solrivex.Common
{
	public class StringAreaIdentifier
	{
		private String _start;
		private String _delimiter;

		public StringAreaIdentifier(String start, String delimiter)
		{
			this.Start = start;
			this.Delimiter = delimiter;
		}

		public String Start
		{
			get { return this._start; }
			set
			{
				if (value == null)
					throw new ArgumentNullException("Start");

				this._start = value;
			}
		}

		public String Delimiter
		{
			get { return this._delimiter; }
			set 
			{
				if (value == null)
					throw new ArgumentNullException("Delimiter");

				this._delimiter = value; 
			}
		}
	}
}
