' Turns a chosen date display pattern and a value type into a UDateBox.CFormatter, built from a
' .NET custom date/time format string and a ja-JP culture. The constructor fixes three settings:
' the pattern, whether a day-of-week token is inserted, and a default token format. GetFormatter
' then picks one format string per call from a nested Select on pattern and value type. The
' JAPANESE pattern switches that call's culture to the Japanese era calendar. Combinations with no
' matching case give Nothing instead of a formatter.
Imports System.Globalization
Imports teltarix.table

Public Class CDateFormatterFactory
    Implements IDateFormatterFactory


    ''' <summary>
    ''' The three arguments are stored as they are in public fields, so they can also be changed
    ''' after construction and take effect on the next GetFormatter call.
    ''' </summary>
    Public Sub New(pattern As Common.EDateFormatPattern, _
                   Optional withDayOfWeek As Boolean = False, _
                   Optional defaultTokenFomat As String = Nothing)
        Me.Pattern = pattern
        Me.WithDayOfWeek = withDayOfWeek
        Me.DefaultTokenFormat = defaultTokenFomat
    End Sub


    Public Pattern As Common.EDateFormatPattern
    Public WithDayOfWeek As Boolean
    Public DefaultTokenFormat As String

    ''' <summary>
    ''' Builds a new formatter on every call; nothing is cached between calls.
    ''' </summary>
    Public Overridable Function GetFormatter(valueType As Common.EValueType) As UDateBox.CFormatter Implements IDateFormatterFactory.GetFormatter
        Dim format As String = Nothing
        ' A fresh culture per call keeps the calendar change made for JAPANESE away from
        ' formatters built for other patterns. Passing False ignores user overrides of the ja-JP
        ' settings, so output does not depend on the machine's regional customisation.
        Dim culture As New CultureInfo("ja-JP", False)

        Dim dayOfWeek As String = ""
        ' The day-of-week token goes right after the date part and only into DATETIME, DATEMINUTE
        ' and DATE formats; e.g. YEAR4 with DATEMINUTE becomes "yyyy/MM/dd(ddd) HH:mm". MONTH,
        ' YEAR, TIME and MINUTE never get it.
        If Me.WithDayOfWeek Then dayOfWeek = "(ddd)"

        Select Case Me.Pattern
            Case Common.EDateFormatPattern.YEAR4
                Select Case valueType
                    Case Common.EValueType.DATETIME
                        format = "yyyy/MM/dd" + dayOfWeek + " HH:mm:ss"
                    Case Common.EValueType.DATEMINUTE
                        format = "yyyy/MM/dd" + dayOfWeek + " HH:mm"
                    Case Common.EValueType.DATE
                        format = "yyyy/MM/dd" + dayOfWeek
                    Case Common.EValueType.MONTH
                        format = "yyyy/MM"
                    Case Common.EValueType.YEAR
                        format = "yyyy"
                    Case Common.EValueType.TIME
                        format = "HH:mm:ss"
                    Case Common.EValueType.MINUTE
                        format = "HH:mm"
                End Select

            ' Same layout as YEAR4 but with two-digit years, so YEAR alone is just "yy".
            Case Common.EDateFormatPattern.YEAR2
                Select Case valueType
                    Case Common.EValueType.DATETIME
                        format = "yy/MM/dd" + dayOfWeek + " HH:mm:ss"
                    Case Common.EValueType.DATEMINUTE
                        format = "yy/MM/dd" + dayOfWeek + " HH:mm"
                    Case Common.EValueType.DATE
                        format = "yy/MM/dd" + dayOfWeek
                    Case Common.EValueType.MONTH
                        format = "yy/MM"
                    Case Common.EValueType.YEAR
                        format = "yy"
                    Case Common.EValueType.TIME
                        format = "HH:mm:ss"
                    Case Common.EValueType.MINUTE
                        format = "HH:mm"
                End Select

            ' The K patterns use kanji unit suffixes instead of slashes and colons; their
            ' time-only formats are the same as those of the other kanji patterns.
            Case Common.EDateFormatPattern.YEAR4K
                Select Case valueType
                    Case Common.EValueType.DATETIME
                        format = "yyyy年MM月dd日" + dayOfWeek + " HH時mm分ss秒"
                    Case Common.EValueType.DATEMINUTE
                        format = "yyyy年MM月dd日" + dayOfWeek + " HH時mm分"
                    Case Common.EValueType.DATE
                        format = "yyyy年MM月dd日" + dayOfWeek
                    Case Common.EValueType.MONTH
                        format = "yyyy年MM月"
                    Case Common.EValueType.YEAR
                        format = "yyyy年"
                    Case Common.EValueType.TIME
                        format = "HH時mm分ss秒"
                    Case Common.EValueType.MINUTE
                        format = "HH時mm分"
                End Select

            Case Common.EDateFormatPattern.YEAR2K
                Select Case valueType
                    Case Common.EValueType.DATETIME
                        format = "yy年MM月dd日" + dayOfWeek + " HH時mm分ss秒"
                    Case Common.EValueType.DATEMINUTE
                        format = "yy年MM月dd日" + dayOfWeek + " HH時mm分"
                    Case Common.EValueType.DATE
                        format = "yy年MM月dd日" + dayOfWeek
                    Case Common.EValueType.MONTH
                        format = "yy年MM月"
                    Case Common.EValueType.YEAR
                        format = "yy年"
                    Case Common.EValueType.TIME
                        format = "HH時mm分ss秒"
                    Case Common.EValueType.MINUTE
                        format = "HH時mm分"
                End Select

            Case Common.EDateFormatPattern.JAPANESE
                ' With the Japanese calendar set, "gg" prints the era name and "yy" the year
                ' within that era rather than the Gregorian year.
                culture.DateTimeFormat.Calendar = New JapaneseCalendar

                Select Case valueType
                    Case Common.EValueType.DATETIME
                        format = "ggyy年MM月dd日" + dayOfWeek + " HH時mm分ss秒"
                    Case Common.EValueType.DATEMINUTE
                        format = "ggyy年MM月dd日" + dayOfWeek + " HH時mm分"
                    Case Common.EValueType.DATE
                        format = "ggyy年MM月dd日" + dayOfWeek
                    Case Common.EValueType.MONTH
                        format = "ggyy年MM月"
                    Case Common.EValueType.YEAR
                        format = "ggyy年"
                    Case Common.EValueType.TIME
                        format = "HH時mm分ss秒"
                    Case Common.EValueType.MINUTE
                        format = "HH時mm分"
                End Select
        End Select

        ' format stays Nothing when the pattern or value type has no case above, and the caller
        ' then gets Nothing rather than a formatter.
        If format IsNot Nothing Then
            Return New UDateBox.CFormatter(format, culture, Me.DefaultTokenFormat)
        Else
            Return Nothing
        End If
    End Function
End Class
