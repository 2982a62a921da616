' Stand-in for the host's Chinese helpers: pinyin initials (from the GB2312 code order of level-1 characters)
' and the Chinese lunar calendar (System.Globalization.ChineseLunisolarCalendar).
Namespace Foxtable

    Friend Module Pinyin
        ' First GB2312 code of each initial's block of level-1 characters, which are ordered by pinyin.
        Private ReadOnly Starts As Integer() = {&HB0A1, &HB0C5, &HB2C1, &HB4EE, &HB6EA, &HB7A2, &HB8C1, &HB9FE, &HBBF7, &HBFA6, &HC0AC,
            &HC2E8, &HC4C3, &HC5B6, &HC5BE, &HC6DA, &HC8BB, &HC8F6, &HCBFA, &HCDDA, &HCEF4, &HD1B9, &HD4D1, &HD7FA}
        Private Const Letters As String = "ABCDEFGHJKLMNOPQRSTWXYZ"

        Function Initials(text As String) As String
            If text Is Nothing Then Return ""
            Dim gb = System.Text.Encoding.GetEncoding("gb2312")
            Dim sb As New System.Text.StringBuilder()
            For Each ch In text
                If AscW(ch) < 128 Then sb.Append(Char.ToUpperInvariant(ch)) : Continue For
                Dim b = gb.GetBytes(ch.ToString())
                If b.Length <> 2 Then Continue For
                Dim code = b(0) * 256 + b(1)
                For i = 0 To Letters.Length - 1
                    If code >= Starts(i) AndAlso code < Starts(i + 1) Then sb.Append(Letters(i)) : Exit For
                Next
            Next
            Return sb.ToString()
        End Function
    End Module

    ''' <summary>A date of the Chinese lunar calendar.</summary>
    Partial Public Class Lunar
        Private Shared ReadOnly Calendar As New System.Globalization.ChineseLunisolarCalendar()
        Public ReadOnly Property Year As Integer
        Public ReadOnly Property Month As Integer
        Public ReadOnly Property Day As Integer
        Public ReadOnly Property IsLeapMonth As Boolean
        Public ReadOnly Property SolarDate As Date

        Sub New(solarDate As Date)
            Me.SolarDate = solarDate.Date
            Year = Calendar.GetYear(solarDate)
            Dim m = Calendar.GetMonth(solarDate)
            Dim leap = Calendar.GetLeapMonth(Year)
            IsLeapMonth = leap > 0 AndAlso m = leap
            Month = If(leap > 0 AndAlso m >= leap, m - 1, m)
            Day = Calendar.GetDayOfMonth(solarDate)
        End Sub

        Sub New(lunarYear As Integer, lunarMonth As Integer, lunarDay As Integer, isLeapMonth As Boolean)
            Year = lunarYear
            Month = lunarMonth
            Day = lunarDay
            Dim leap = Calendar.GetLeapMonth(lunarYear)
            Me.IsLeapMonth = isLeapMonth AndAlso leap = lunarMonth + 1
            Dim index = If(leap > 0 AndAlso (lunarMonth >= leap OrElse Me.IsLeapMonth), lunarMonth + 1, lunarMonth)
            SolarDate = Calendar.ToDateTime(lunarYear, index, lunarDay, 0, 0, 0, 0)
        End Sub
    End Class
End Namespace
