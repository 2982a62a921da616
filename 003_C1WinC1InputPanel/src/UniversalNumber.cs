using System;
using System.Globalization;
using System.Text;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// The value of a numeric box: a decimal magnitude with its own sign flag, so that "-0" typed
	/// before any digit keeps its sign, or empty (no value). It converts to the digit strings of a
	/// FormattedNumber for a NumericFormatField, and back from the digits the user edits.
	/// </summary>
	internal class UniversalNumber
	{
		private decimal _magnitude;
		private bool _negative;
		private bool _empty = true;
		private bool _zero = true;

		internal UniversalNumber()
		{
		}

		#region Properties

		internal bool IsEmpty
		{
			get { return _empty; }
		}

		internal bool IsNegative
		{
			get { return !_empty && _negative; }
		}

		/// <summary>
		/// True when the digits last assigned or formatted are all zero; a tiny value that rounds to
		/// zero in the format counts as zero.
		/// </summary>
		internal bool IsZero
		{
			get { return _zero; }
		}

		#endregion

		#region Assignment

		internal void Clear()
		{
			_magnitude = 0m;
			_negative = false;
			_empty = true;
			_zero = true;
		}

		internal void AssignValue(decimal value)
		{
			_negative = value < 0;
			_magnitude = Math.Abs(value);
			_empty = false;
			_zero = _magnitude == 0m;
		}

		/// <summary>
		/// Takes the value of the digits the user has edited.
		/// </summary>
		/// <param name="number">The digits, signs, scale shift and hex mode.</param>
		/// <param name="emptyIfNoDigits">True when removing digits: with no integer or decimal
		/// digit left the number becomes empty. False when typing: the number is a value (zero)
		/// even before its first digit, as after typing the decimal separator.</param>
		internal void AssignNumber(FormattedNumber number, bool emptyIfNoDigits)
		{
			if (emptyIfNoDigits && number.IntDigits.Length == 0 && number.DecDigits.Length == 0)
			{
				Clear();
				return;
			}

			decimal value;
			if (number.IsHex)
			{
				value = ParseHex(number.IntDigits);
			}
			else
			{
				value = ParseDigits(number.IntDigits, number.DecDigits);
				int exponent = 0;
				if (number.ExpDigits.Length > 0)
				{
					exponent = int.Parse(number.ExpDigits, NumberStyles.None, CultureInfo.InvariantCulture);
					if (number.IsExpNegative)
						exponent = -exponent;
				}
				// The digits show the value times 10^ScaleShift (percent, per mille).
				value = Shift(value, exponent - number.ScaleShift);
			}

			_magnitude = value;
			_negative = number.IsNegative;
			_empty = false;
			_zero = value == 0m;
		}

		/// <summary>
		/// Changes the sign; an empty number has none to change.
		/// </summary>
		internal bool Negate()
		{
			if (_empty)
				return false;
			_negative = !_negative;
			return true;
		}

		/// <summary>
		/// The signed value; 0 when empty.
		/// </summary>
		internal decimal GetValue()
		{
			return _negative ? -_magnitude : _magnitude;
		}

		#endregion

		#region Format

		/// <summary>
		/// Fills the digits of number for the field: rounded to its decimals, padded to its
		/// minimum digits, in hex or with an exponent as the field says. An empty number leaves
		/// the digits empty and keeps the sign typed so far.
		/// </summary>
		internal void Format(NumericFormatField field, FormattedNumber number)
		{
			number.Clear(field, true);
			if (_empty)
				return;
			number.IsNegative = _negative;

			if (field.IsHex)
			{
				decimal whole = Math.Round(_magnitude, 0, MidpointRounding.AwayFromZero);
				number.IntDigits = ToHex(whole, field.HexLowerCase).PadLeft(field.MinIntDigitCount, '0');
				_zero = whole == 0m;
				return;
			}

			decimal shown = Shift(_magnitude, field.ScaleShift);
			if (field.ExponentPartAllowable)
				FormatExponent(field, number, shown);
			else
				FormatFixed(field, number, shown);
		}

		private void FormatFixed(NumericFormatField field, FormattedNumber number, decimal shown)
		{
			if (!field.KeepScale)
				shown = Math.Round(shown, field.MaxDecDigitCount, MidpointRounding.AwayFromZero);
			string intDigits;
			string decDigits;
			Split(shown, out intDigits, out decDigits);
			number.IntDigits = IntPart(intDigits, field.MinIntDigitCount);
			number.DecDigits = field.KeepScale ? decDigits : DecPart(decDigits, field.MinDecDigitCount);
			_zero = shown == 0m;
		}

		/// <summary>
		/// The mantissa gets as many integer digits as the field allows; the exponent makes up the
		/// rest. Example: 1234.5 in "E2" gives 1.23 and exponent 3.
		/// </summary>
		private void FormatExponent(NumericFormatField field, FormattedNumber number, decimal shown)
		{
			int intCount = field.MaxIntDigitCount;
			decimal low = Pow10(intCount - 1);
			decimal high = low * 10m;
			int exponent = 0;
			decimal mantissa = shown;
			if (mantissa != 0m)
			{
				while (mantissa >= high)
				{
					mantissa /= 10m;
					exponent++;
				}
				while (mantissa < low)
				{
					mantissa *= 10m;
					exponent--;
				}
				mantissa = Math.Round(mantissa, field.MaxDecDigitCount, MidpointRounding.AwayFromZero);
				// Rounding up can carry into one more digit, for example 9.996 to 10.00.
				if (mantissa >= high)
				{
					mantissa = Math.Round(mantissa / 10m, field.MaxDecDigitCount, MidpointRounding.AwayFromZero);
					exponent++;
				}
			}
			string intDigits;
			string decDigits;
			Split(mantissa, out intDigits, out decDigits);
			number.IntDigits = IntPart(intDigits, field.MinIntDigitCount);
			number.DecDigits = DecPart(decDigits, field.MinDecDigitCount);
			number.IsExpNegative = exponent < 0;
			number.ExpDigits = Math.Abs(exponent).ToString(CultureInfo.InvariantCulture).PadLeft(field.MinExpDigitCount, '0');
			_zero = mantissa == 0m;
		}

		#endregion

		#region Helpers

		private static void Split(decimal value, out string intDigits, out string decDigits)
		{
			string s = value.ToString(CultureInfo.InvariantCulture);
			int point = s.IndexOf('.');
			if (point < 0)
			{
				intDigits = s;
				decDigits = string.Empty;
			}
			else
			{
				intDigits = s.Substring(0, point);
				decDigits = s.Substring(point + 1);
			}
		}

		/// <summary>
		/// A lone zero is dropped when the field requires no integer digit ("#.##" shows 0.5 as
		/// ".5"); then the digits are padded to the minimum.
		/// </summary>
		private static string IntPart(string digits, int minDigits)
		{
			if (digits == "0")
				digits = string.Empty;
			return digits.PadLeft(minDigits, '0');
		}

		/// <summary>
		/// Trailing zeros are dropped down to the minimum, then the digits are padded to it.
		/// </summary>
		private static string DecPart(string digits, int minDigits)
		{
			int length = digits.Length;
			while (length > minDigits && digits[length - 1] == '0')
				length--;
			return digits.Substring(0, length).PadRight(minDigits, '0');
		}

		private static decimal ParseDigits(string intDigits, string decDigits)
		{
			string s = (intDigits.Length > 0 ? intDigits : "0") + (decDigits.Length > 0 ? "." + decDigits : string.Empty);
			try
			{
				return decimal.Parse(s, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture);
			}
			catch (OverflowException)
			{
				// More integer digits than a decimal holds: the largest value.
				return decimal.MaxValue;
			}
		}

		private static decimal ParseHex(string digits)
		{
			decimal value = 0m;
			try
			{
				foreach (char c in digits)
				{
					int d = c <= '9' ? c - '0' : char.ToUpperInvariant(c) - 'A' + 10;
					value = value * 16m + d;
				}
			}
			catch (OverflowException)
			{
				value = decimal.MaxValue;
			}
			return value;
		}

		private static string ToHex(decimal value, bool lowerCase)
		{
			string digits = lowerCase ? "0123456789abcdef" : "0123456789ABCDEF";
			StringBuilder sb = new StringBuilder();
			do
			{
				decimal q = decimal.Truncate(value / 16m);
				int d = (int)(value - q * 16m);
				sb.Insert(0, digits[d]);
				value = q;
			}
			while (value > 0m);
			return sb.ToString();
		}

		/// <summary>
		/// value times 10^exponent; beyond the decimal range the result is the largest value, below
		/// its precision it fades to zero.
		/// </summary>
		private static decimal Shift(decimal value, int exponent)
		{
			try
			{
				for (; exponent > 0; exponent--)
					value *= 10m;
			}
			catch (OverflowException)
			{
				return decimal.MaxValue;
			}
			for (; exponent < 0 && value != 0m; exponent++)
				value /= 10m;
			return value;
		}

		private static decimal Pow10(int exponent)
		{
			decimal value = 1m;
			for (int i = 0; i < exponent; i++)
				value *= 10m;
			return value;
		}

		#endregion
	}
}
