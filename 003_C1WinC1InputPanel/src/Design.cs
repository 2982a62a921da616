using System;
using System.ComponentModel;
using System.Globalization;

namespace C1.Win.C1InputPanel.Design
{
	/// <summary>
	/// Converter of a format pattern number of the numeric box: -1 (not set, the culture's
	/// pattern is used) is shown as InputConst.PatternNotSetText, the valid patterns 0..max are
	/// offered as standard values.
	/// </summary>
	internal abstract class PatternConverter : Int32Converter
	{
		private readonly int _maxPattern;

		protected PatternConverter(int maxPattern)
		{
			_maxPattern = maxPattern;
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
		{
			string s = value as string;
			if (s != null && s.Trim() == InputConst.PatternNotSetText)
				return -1;
			return base.ConvertFrom(context, culture, value);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string) && value is int && (int)value < 0)
				return InputConst.PatternNotSetText;
			return base.ConvertTo(context, culture, value, destinationType);
		}

		public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			int[] values = new int[_maxPattern + 2];
			for (int i = 0; i < values.Length; i++)
				values[i] = i - 1;
			return new StandardValuesCollection(values);
		}
	}

	/// <summary>
	/// Positive patterns: 0..3, the range of NumberFormatInfo.CurrencyPositivePattern and
	/// PercentPositivePattern.
	/// </summary>
	internal class PositivePatternConverter : PatternConverter
	{
		public PositivePatternConverter() : base(3)
		{
		}
	}

	/// <summary>
	/// Negative patterns: 0..15, the widest range (NumberFormatInfo.CurrencyNegativePattern).
	/// </summary>
	internal class NegativePatternConverter : PatternConverter
	{
		public NegativePatternConverter() : base(15)
		{
		}
	}

	/// <summary>
	/// Shows a settings object as an expandable node of the property grid, with an empty
	/// summary text in place of the type name.
	/// </summary>
	internal class GenericExpandableConverter : ExpandableObjectConverter
	{
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			if (destinationType == typeof(string) && value != null)
				return string.Empty;
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}
}
