/*
 * Holds a number split into separate digit strings for the integer part, the decimal part and the
 * exponent, together with flags for the number's sign, the exponent's sign and hex form, and a
 * scale shift that callers fill in piece by piece.
 */
namespace C1.Win.C1InputPanel
{
	internal class FormattedNumber
	{
		private string _intDigits = string.Empty;
		private string _decDigits = string.Empty;
		private string _exponent = string.Empty;
		private int _scaleShift;
		private bool _isNegative;
		private bool _isExpNegative;
		private bool _isHex;

		internal FormattedNumber()
		{
		}

		internal string IntDigits 
		{
			get	{ return _intDigits; }
			set	{ _intDigits = value; }
		}

		internal string DecDigits 
		{
			get	{ return _decDigits; }
			set	{ _decDigits = value; }
		}

		internal string ExpDigits 
		{
			get	{ return _exponent; }
			set	{ _exponent = value; }
		}

		internal int ScaleShift 
		{
			get	{ return _scaleShift; }
			set	{ _scaleShift = value; }
		}

		internal bool IsNegative 
		{
			get	{ return _isNegative; }
			set	{ _isNegative = value; }
		}

		internal bool IsExpNegative 
		{
			get	{ return _isExpNegative; }
			set	{ _isExpNegative = value; }
		}

		internal bool IsHex 
		{
			get	{ return _isHex; }
			set	{ _isHex = value; }
		}

		/// <summary>
		/// Empties all three digit strings, clears the exponent sign and clears IsNegative only
		/// when keepNegative is false. It then copies ScaleShift and IsHex from ff, so ff must not
		/// be null.
		/// </summary>
		internal void Clear( NumericFormatField ff, bool keepNegative )
		{
			_intDigits = string.Empty;
			_decDigits = string.Empty;
			_exponent = string.Empty;
			if ( ! keepNegative )
				_isNegative = false;
			_isExpNegative = false;
			_scaleShift = ff.ScaleShift;
			_isHex = ff.IsHex;
		}
	}
}
