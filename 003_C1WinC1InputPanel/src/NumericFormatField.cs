using System;
using System.Globalization;
using System.Text;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// One section (positive or negative) of the numeric box format, compiled into a display
	/// template. The template is the literal text of the section with three codes marking where the
	/// digits go: '\u0001' the integer digits, '\u0002' the decimal separator and decimal digits,
	/// '\u0003' the exponent prefix and exponent digits. XInputNumericBox.UpdateText fills the
	/// template; UniversalNumber.Format produces the digits for it.
	/// </summary>
	internal class NumericFormatField
	{
		internal const char IntSlot = '\u0001';
		internal const char DecSlot = '\u0002';
		internal const char ExpSlot = '\u0003';

		/// <summary>
		/// The editor takes at most two exponent digits, which cover the decimal range (1e-28 to
		/// 7.9e28), so a longer minimum is shortened to two.
		/// </summary>
		private const int MaxExpDigitCount = 2;
		/// <summary>
		/// 2^96 - 1, the largest decimal, has 24 hexadecimal digits.
		/// </summary>
		private const int MaxHexDigitCount = 24;
		/// <summary>
		/// The number of decimals a decimal value can carry.
		/// </summary>
		private const int MaxDecimals = 28;

		// Patterns of the standard formats: 'n' is the number, '$' the currency symbol, '%' the
		// percent symbol, '-' the negative sign; other characters are literal. They are indexed by
		// the pattern numbers of NumberFormatInfo.
		private static readonly string[] CurrencyPositivePatterns = { "$n", "n$", "$ n", "n $" };
		private static readonly string[] CurrencyNegativePatterns = {
			"($n)", "-$n", "$-n", "$n-", "(n$)", "-n$", "n-$", "n$-",
			"-n $", "-$ n", "n $-", "$ n-", "$ -n", "n- $", "($ n)", "(n $)", "$- n" };
		private static readonly string[] NumberNegativePatterns = { "(n)", "-n", "- n", "n-", "n -" };
		private static readonly string[] PercentPositivePatterns = { "n %", "n%", "%n", "% n" };
		private static readonly string[] PercentNegativePatterns = {
			"-n %", "-n%", "-%n", "%-n", "%n-", "n-%", "n%-", "-% n", "n %-", "% n-", "% -n", "n- %" };

		private XInputNumericBox _owner;
		private bool _negativePart;

		private string _format;
		private int[] _groupSizes = new int[0];
		private string _groupSeparator = string.Empty;
		private string _decimalSeparator = string.Empty;
		private string _positiveExponentPrefix = string.Empty;
		private string _negativeExponentPrefix = string.Empty;
		private int _minIntDigitCount;
		private int _maxIntDigitCount;
		private int _minDecDigitCount;
		private int _maxDecDigitCount;
		private int _minExpDigitCount;
		private int _scaleShift;
		private bool _hasExponent;
		private bool _isHex;
		private bool _hexLowerCase;
		private bool _keepScale;
		private bool _prefixedByMinus;
		private bool _suffixedByMinus;

		/// <param name="owner">The numeric box the field formats for.</param>
		/// <param name="negativePart">True for the field that shows negative values.</param>
		internal NumericFormatField(XInputNumericBox owner, bool negativePart)
		{
			_owner = owner;
			_negativePart = negativePart;
		}

		#region Properties

		/// <summary>
		/// The display template; null until UpdateFormat has run, see IsEmpty.
		/// </summary>
		internal string Format
		{
			get { return _format; }
		}

		/// <summary>
		/// True while no format has been compiled yet.
		/// </summary>
		internal bool IsEmpty
		{
			get { return _format == null; }
		}

		/// <summary>
		/// Digit group sizes from the right, the last one repeating; empty when the format does not
		/// group.
		/// </summary>
		internal int[] GroupSizes
		{
			get { return _groupSizes; }
		}

		internal string GroupSeparator
		{
			get { return _groupSeparator; }
		}

		internal string DecimalSeparator
		{
			get { return _decimalSeparator; }
		}

		internal string PositiveExponentPrefix
		{
			get { return _positiveExponentPrefix; }
		}

		internal string NegativeExponentPrefix
		{
			get { return _negativeExponentPrefix; }
		}

		internal bool DecimalPartAllowable
		{
			get { return _maxDecDigitCount > 0; }
		}

		internal bool ExponentPartAllowable
		{
			get { return _hasExponent; }
		}

		internal bool IsHex
		{
			get { return _isHex; }
		}

		internal bool HexLowerCase
		{
			get { return _hexLowerCase; }
		}

		/// <summary>
		/// True for the general format, which shows a value with the decimals it carries instead of
		/// rounding it to a fixed count.
		/// </summary>
		internal bool KeepScale
		{
			get { return _keepScale; }
		}

		internal int MinIntDigitCount
		{
			get { return _minIntDigitCount; }
		}

		internal int MaxIntDigitCount
		{
			get { return _maxIntDigitCount; }
		}

		internal int MinDecDigitCount
		{
			get { return _minDecDigitCount; }
		}

		internal int MaxDecDigitCount
		{
			get { return _maxDecDigitCount; }
		}

		internal int MinExpDigitCount
		{
			get { return _minExpDigitCount; }
		}

		/// <summary>
		/// The shown number is the value times 10^ScaleShift: 2 for percent, 3 for per mille, -3
		/// for each scaling comma of a custom format.
		/// </summary>
		internal int ScaleShift
		{
			get { return _scaleShift; }
		}

		/// <summary>
		/// The template shows a negative sign before the digits (only literals precede it).
		/// </summary>
		internal bool PrefixedByMinus
		{
			get { return _prefixedByMinus; }
		}

		/// <summary>
		/// The template shows a negative sign after the digits (only literals follow it).
		/// </summary>
		internal bool SuffixedByMinus
		{
			get { return _suffixedByMinus; }
		}

		#endregion

		#region UpdateFormat

		/// <summary>
		/// Compiles one format section.
		/// </summary>
		/// <param name="nfi">The culture data: separators, symbols, group sizes and patterns.</param>
		/// <param name="format">A standard format ("N2", "C", "" ...) or one custom section.</param>
		/// <param name="standardFormat">True when format is a standard format.</param>
		/// <param name="emptyNegativeSection">True when a custom format has no negative section, so
		/// the negative field shows the positive section behind a negative sign.</param>
		internal void UpdateFormat(NumberFormatInfo nfi, string format, bool standardFormat, bool emptyNegativeSection)
		{
			_groupSizes = new int[0];
			_groupSeparator = string.Empty;
			_decimalSeparator = nfi.NumberDecimalSeparator;
			_positiveExponentPrefix = string.Empty;
			_negativeExponentPrefix = string.Empty;
			_minIntDigitCount = 1;
			_maxIntDigitCount = InputConst.NumericBox_MaxDigitPlaces;
			_minDecDigitCount = 0;
			_maxDecDigitCount = 0;
			_minExpDigitCount = 0;
			_scaleShift = 0;
			_hasExponent = false;
			_isHex = false;
			_hexLowerCase = false;
			_keepScale = false;

			string template;
			if (standardFormat)
			{
				template = CompileStandard(nfi, format);
			}
			else
			{
				template = CompileCustom(nfi, format);
				if (_negativePart && emptyNegativeSection)
					template = nfi.NegativeSign + template;
			}
			_format = template;

			// Rounding takes at most 28 decimals, and the padding never goes past the digits the
			// box accepts.
			if (_maxDecDigitCount > MaxDecimals)
				_maxDecDigitCount = MaxDecimals;
			if (_minDecDigitCount > _maxDecDigitCount)
				_minDecDigitCount = _maxDecDigitCount;
			if (_minIntDigitCount > _maxIntDigitCount)
				_minIntDigitCount = _maxIntDigitCount;

			// The sign counts as prefix or suffix only when nothing but literals lies between it
			// and the end of the text.
			int first = -1;
			int last = -1;
			for (int i = 0; i < template.Length; i++)
			{
				if (template[i] == IntSlot || template[i] == DecSlot || template[i] == ExpSlot)
				{
					if (first < 0)
						first = i;
					last = i;
				}
			}
			string sign = nfi.NegativeSign;
			_prefixedByMinus = sign.Length > 0 && first > 0 && template.Substring(0, first).Contains(sign);
			_suffixedByMinus = sign.Length > 0 && last >= 0 && template.Substring(last + 1).Contains(sign);
		}

		/// <summary>
		/// A standard format is a letter with an optional precision of up to two digits; an empty
		/// format is the general one.
		/// </summary>
		private string CompileStandard(NumberFormatInfo nfi, string format)
		{
			char letter = format.Length > 0 ? format[0] : 'G';
			int precision = -1;
			if (format.Length > 1)
				precision = int.Parse(format.Substring(1), CultureInfo.InvariantCulture);

			string pattern = "n";
			string negativePattern = "-n";
			switch (char.ToUpperInvariant(letter))
			{
				case 'C':
					_maxDecDigitCount = _minDecDigitCount = precision >= 0 ? precision : nfi.CurrencyDecimalDigits;
					_groupSizes = nfi.CurrencyGroupSizes;
					_groupSeparator = nfi.CurrencyGroupSeparator;
					_decimalSeparator = nfi.CurrencyDecimalSeparator;
					pattern = Pick(CurrencyPositivePatterns, nfi.CurrencyPositivePattern);
					negativePattern = Pick(CurrencyNegativePatterns, nfi.CurrencyNegativePattern);
					break;
				case 'N':
					_maxDecDigitCount = _minDecDigitCount = precision >= 0 ? precision : nfi.NumberDecimalDigits;
					_groupSizes = nfi.NumberGroupSizes;
					_groupSeparator = nfi.NumberGroupSeparator;
					negativePattern = Pick(NumberNegativePatterns, nfi.NumberNegativePattern);
					break;
				case 'P':
					_maxDecDigitCount = _minDecDigitCount = precision >= 0 ? precision : nfi.PercentDecimalDigits;
					_groupSizes = nfi.PercentGroupSizes;
					_groupSeparator = nfi.PercentGroupSeparator;
					_decimalSeparator = nfi.PercentDecimalSeparator;
					_scaleShift = 2;
					pattern = Pick(PercentPositivePatterns, nfi.PercentPositivePattern);
					negativePattern = Pick(PercentNegativePatterns, nfi.PercentNegativePattern);
					break;
				case 'F':
					_maxDecDigitCount = _minDecDigitCount = precision >= 0 ? precision : nfi.NumberDecimalDigits;
					break;
				case 'D':
					// Integers only; the precision is the minimum number of digits.
					_minIntDigitCount = precision > 0 ? precision : 1;
					break;
				case 'E':
					_hasExponent = true;
					_maxDecDigitCount = _minDecDigitCount = precision >= 0 ? precision : 6;
					_maxIntDigitCount = 1;
					_minExpDigitCount = MaxExpDigitCount;
					// The standard exponent always shows its sign.
					_positiveExponentPrefix = letter + nfi.PositiveSign;
					_negativeExponentPrefix = letter + nfi.NegativeSign;
					break;
				case 'X':
					_isHex = true;
					_hexLowerCase = letter == 'x';
					_minIntDigitCount = precision > 0 ? precision : 1;
					_maxIntDigitCount = MaxHexDigitCount;
					break;
				default:
					// General: no grouping, as many decimals as the value carries.
					_maxDecDigitCount = MaxDecimals;
					_keepScale = true;
					break;
			}
			StringBuilder sb = new StringBuilder();
			foreach (char c in _negativePart ? negativePattern : pattern)
			{
				switch (c)
				{
					case 'n':
						sb.Append(IntSlot);
						if (_maxDecDigitCount > 0)
							sb.Append(DecSlot);
						if (_hasExponent)
							sb.Append(ExpSlot);
						break;
					case '$':
						sb.Append(nfi.CurrencySymbol);
						break;
					case '%':
						sb.Append(nfi.PercentSymbol);
						break;
					case '-':
						sb.Append(nfi.NegativeSign);
						break;
					default:
						sb.Append(c);
						break;
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// Compiles one custom section: '0' and '#' are digit placeholders, the first '.' the
		/// decimal point, ',' between integer placeholders turns on grouping and right before the
		/// decimal point (or the end of the digits) divides by 1000, '%' and '‰' scale by 100 and
		/// 1000, 'E'/'e' followed by '0's (optionally after '+' or '-') starts the exponent, '\' and
		/// quotes make literals; everything else is literal.
		/// </summary>
		private string CompileCustom(NumberFormatInfo nfi, string format)
		{
			StringBuilder sb = new StringBuilder();
			bool seenDecimal = false;
			bool intSlot = false;
			bool grouping = false;
			bool zeroSeen = false;
			int pendingCommas = 0;
			int intPlaceholders = 0;
			int minInt = 0;
			int decPlaceholders = 0;
			int minDec = 0;

			for (int i = 0; i < format.Length; i++)
			{
				char c = format[i];
				if (c == '0' || c == '#')
				{
					if (!seenDecimal)
					{
						if (!intSlot)
						{
							sb.Append(IntSlot);
							intSlot = true;
						}
						// A comma with placeholders on both sides is a group separator.
						if (pendingCommas > 0)
						{
							grouping = true;
							pendingCommas = 0;
						}
						intPlaceholders++;
						// Every placeholder from the first '0' on is a required digit.
						if (c == '0')
							zeroSeen = true;
						if (zeroSeen)
							minInt++;
					}
					else
					{
						decPlaceholders++;
						// Decimals up to the last '0' are always shown.
						if (c == '0')
							minDec = decPlaceholders;
					}
					continue;
				}
				if (c == ',')
				{
					if (!seenDecimal && intPlaceholders > 0)
						pendingCommas++;
					continue;
				}

				// Any other character ends a run of commas; those right after the digits scale.
				_scaleShift -= 3 * pendingCommas;
				pendingCommas = 0;

				switch (c)
				{
					case '.':
						if (!seenDecimal)
						{
							seenDecimal = true;
							if (!intSlot)
							{
								sb.Append(IntSlot);
								intSlot = true;
							}
							sb.Append(DecSlot);
						}
						break;
					case '%':
						_scaleShift += 2;
						sb.Append(nfi.PercentSymbol);
						break;
					case '\u2030':
						_scaleShift += 3;
						sb.Append(nfi.PerMilleSymbol);
						break;
					case '\\':
						if (i + 1 < format.Length)
							sb.Append(format[++i]);
						break;
					case '\'':
					case '"':
						int end = format.IndexOf(c, i + 1);
						if (end < 0)
							end = format.Length;
						sb.Append(format, i + 1, end - i - 1);
						i = end;
						break;
					case 'E':
					case 'e':
						int j = i + 1;
						bool plus = false;
						if (j < format.Length && (format[j] == '+' || format[j] == '-'))
						{
							plus = format[j] == '+';
							j++;
						}
						int zeros = 0;
						while (j + zeros < format.Length && format[j + zeros] == '0')
							zeros++;
						if (zeros == 0 || _hasExponent)
						{
							// Not an exponent specifier: a literal letter.
							sb.Append(c);
							break;
						}
						if (!intSlot)
						{
							sb.Append(IntSlot);
							intSlot = true;
						}
						sb.Append(ExpSlot);
						_hasExponent = true;
						_minExpDigitCount = Math.Min(zeros, MaxExpDigitCount);
						_positiveExponentPrefix = plus ? c + nfi.PositiveSign : c.ToString();
						_negativeExponentPrefix = c + nfi.NegativeSign;
						i = j + zeros - 1;
						break;
					default:
						sb.Append(c);
						break;
				}
			}
			_scaleShift -= 3 * pendingCommas;

			// A format without placeholders still needs a place for the digits typed.
			if (!intSlot)
				sb.Append(IntSlot);
			// A decimal point without decimal placeholders shows no decimals and no separator.
			if (seenDecimal && decPlaceholders == 0)
				sb.Replace(DecSlot.ToString(), string.Empty);

			if (grouping)
			{
				_groupSizes = nfi.NumberGroupSizes;
				_groupSeparator = nfi.NumberGroupSeparator;
			}
			_minIntDigitCount = minInt;
			_minDecDigitCount = minDec;
			_maxDecDigitCount = decPlaceholders;
			if (_hasExponent)
			{
				// The mantissa has as many integer digits as the format has placeholders.
				_maxIntDigitCount = Math.Max(1, Math.Min(intPlaceholders, MaxDecimals));
			}
			return sb.ToString();
		}

		private static string Pick(string[] patterns, int index)
		{
			if (index < 0 || index >= patterns.Length)
				index = 0;
			return patterns[index];
		}

		#endregion
	}
}
