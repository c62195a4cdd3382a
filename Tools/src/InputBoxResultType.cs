/*
 * A plain set of result type choices with implicit values: Any is zero and UInt64 is thirteen.
 */
using System;

namespace Tools
{
	/// <summary>
	/// Enumerated casting support class for the InputBox class providing strict
	/// data type validation options
	/// </summary>
	public enum InputBoxResultType 
	{
		Any,
		Boolean,
		Byte,
		Char,
		Date,
		Decimal,
		Double,
		Float,
		Int16,
		Int32,
		Int64,
		UInt16,
		UInt32,
		UInt64
	}
}
