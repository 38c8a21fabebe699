' Lenient conversion helpers shared across the program. NothingToNull and NullToNothing map
' between VB Nothing and DBNull. The numeric helpers fall back to 0 instead of throwing. The
' Date-to-string helpers format only boxed Date values, and the StrTo* parsers pick a fixed
' pattern from the input length and return Date.MinValue when nothing matches. The To*Value and
' ToConst*Value factories first map DBNull to Nothing, send date-typed strings through the
' matching StrTo* parser, and then wrap the result in a CValue or CConstValue tagged with an
' MEnum.EValueType; every parser shares the module-level dateFormat.
Imports System.Globalization
Imports System.Data.SqlClient

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Cast
    ''' <summary>
    ''' As a Module, every member is shared and can be called unqualified wherever the Cast
    ''' namespace is imported, so these helpers carry no per-instance state except the shared
    ''' dateFormat field.
    ''' </summary>
    Public Module MCast

#Region "日付フォーマット定義"
        ''' <summary>
        ''' A freshly constructed DateTimeFormatInfo is culture-independent, so "/" and ":" in the
        ''' ParseExact patterns below mean literal slash and colon whatever the machine culture is.
        ''' The field is Friend and writable, and every StrTo* parser reads it, so changing its
        ''' separators or calendar changes how all of them parse.
        ''' </summary>
        Friend dateFormat As New DateTimeFormatInfo

#End Region

#Region "System関連キャスト"

        ''' <summary>
        ''' DB変換用Null変換
        ''' </summary>
        ''' <param name="v">元の値</param>
        ''' <returns>DB Null変換後の値</returns>
        ''' <remarks></remarks>
        Public Function NothingToNull(ByVal v As Object) As Object
            ' Nothing becomes DBNull.Value, which is how ADO.NET represents a database NULL. Any
            ' other value is returned unchanged, so an empty string stays an empty string rather
            ' than becoming NULL.
            If (v Is Nothing) Then
                Return DBNull.Value
            Else
                Return v
            End If
        End Function

        ''' <summary>
        ''' VB変換用Nothing変換
        ''' </summary>
        ''' <param name="v">元の値</param>
        ''' <returns>VB Nothing変換後の値</returns>
        ''' <remarks></remarks>
        Public Function NullToNothing(ByVal v As Object) As Object
            ' This is the inverse of NothingToNull. The Is test compares against the single shared
            ' DBNull.Value instance, so only real database nulls are mapped; Nothing and empty
            ' strings pass through as they are.
            If (v Is DBNull.Value) Then
                Return Nothing
            Else
                Return v
            End If
        End Function

        ''' <summary>
        ''' Long型にキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>Long型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToLong(ByVal v As Object) As Long
            Try
                ' IsNumeric is False for Nothing, DBNull, an empty string and non-numeric text,
                ' and all of those fall through to 0, so callers cannot tell a genuine 0 apart
                ' from missing or invalid input.
                If IsNumeric(v) = True Then
                    ' CType to Long rounds rather than truncates, using banker's rounding: "2.5"
                    ' becomes 2 and "3.5" becomes 4.
                    Return CType(v, Long)
                End If
                Return 0
            Catch ex As Exception
                ' This catch handles input that is numeric but outside the Long range, such as
                ' 1E+30, which throws OverflowException during CType and is reported as 0.
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Integer型にキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>Integer型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToInt(ByVal v As Object) As Integer
            Try
                If IsNumeric(v) = True Then
                    ' The conversion rounds as CType to Long does. A value that passes IsNumeric
                    ' but exceeds the Integer range, such as "3000000000", throws here and is
                    ' turned into 0 by the catch below.
                    Return CType(v, Integer)
                End If
                Return 0
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Decimal型にキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>Decimal型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToDecimal(ByVal v As Object) As Decimal
            Try
                If IsNumeric(v) = True Then
                    ' Decimal keeps the fractional part, so "12.34" stays 12.34; only values
                    ' beyond the Decimal range reach the catch and yield 0.
                    Return CType(v, Decimal)
                End If
                Return 0
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Single型にキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>Single型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToSingle(ByVal v As Object) As Single
            Try
                If IsNumeric(v) = True Then
                    Return CType(v, Single)
                End If
                Return 0
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 日付フォーマットにキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>日付フォーマットに変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToDateStr(ByVal v As Object) As Object
            Try
                ' Only a boxed Date is formatted. A string that merely looks like a date, or
                ' Nothing or DBNull, gives Nothing without any parsing.
                If TypeOf v Is Date Then
                    ' Format is called without a format provider, so the "/" placeholder takes the
                    ' current culture's date separator. Output therefore follows the thread
                    ' culture, while StrToDate parses with the culture-independent dateFormat.
                    Return Format(v, "yyyy/MM/dd")
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 日付時刻フォーマットにキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>日付時刻フォーマットに変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToDateTimeStr(ByVal v As Object) As Object
            Try
                If TypeOf v Is Date Then
                    ' HH is the 24-hour clock, so a time of 1:05:09 in the afternoon is written as
                    ' "13:05:09".
                    Return Format(v, "yyyy/MM/dd HH:mm:ss")
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 日付分単位フォーマットにキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>日付分単位フォーマットに変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToDateMinuteStr(ByVal v As Object) As Object
            Try
                If TypeOf v Is Date Then
                    ' The seconds are dropped, not rounded: 09:30:59 is written as "09:30".
                    Return Format(v, "yyyy/MM/dd HH:mm")
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 時刻フォーマットにキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>時刻フォーマットに変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToTimeStr(ByVal v As Object) As Object
            Try
                If TypeOf v Is Date Then
                    ' Only the time of day is kept; the date part of the value is ignored.
                    Return Format(v, "HH:mm:ss")
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 時間フォーマットにキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>時間フォーマットに変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToMinuteStr(ByVal v As Object) As Object
            Try
                If TypeOf v Is Date Then
                    ' The result is hour and minute only, with seconds dropped without rounding,
                    ' so 23:59:59 gives "23:59".
                    Return Format(v, "HH:mm")
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 月フォーマットにキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>月フォーマットに変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToMonthStr(ByVal v As Object) As Object
            Try
                If TypeOf v Is Date Then
                    ' A non-Date input yields Nothing, but a failure inside Format yields an empty
                    ' string from the catch below, so callers testing the result must handle both.
                    Return Format(v, "yyyy/MM")
                End If
                Return Nothing
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 年フォーマットにキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>年フォーマットに変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToYearStr(ByVal v As Object) As Object
            Try
                If TypeOf v Is Date Then
                    ' Only the four-digit year is written; month, day and time are discarded.
                    Return Format(v, "yyyy")
                End If
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Date型にキャスト
        ''' </summary>
        ''' <param name="dateStr">キャスト対象</param>
        ''' <returns>Date型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function StrToDate(ByVal dateStr As String) As Date
            Try
                ' A null or empty string gives Date.MinValue, which serves as the "no value"
                ' result for every StrTo* parser. A whitespace-only string skips this test but
                ' matches no accepted length, so it still ends at Date.MinValue.
                If String.IsNullOrEmpty(dateStr) = True Then
                    Return Date.MinValue
                End If
                'フォーマットに応じて変換
                If dateStr.Length = 10 Then
                    ' A 10-character input is taken as the slashed form. The parsed value goes
                    ' through CValue.Regularize with the DATE type before it is returned, so
                    ' callers get the value as Regularize adjusts it, not the raw ParseExact
                    ' result.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyy/MM/dd", dateFormat), MEnum.EValueType.DATE)
                ElseIf dateStr.Length = 8 Then
                    ' An 8-character input is taken as the compact digits-only form and
                    ' regularized the same way.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyyMMdd", dateFormat), MEnum.EValueType.DATE)
                End If
                ' Any other length, such as a date written without zero padding, is treated as
                ' unparseable rather than guessed at.
                Return Date.MinValue
            Catch ex As Exception
                ' An input of the right length but the wrong shape, such as a 10-character date
                ' with hyphens, makes ParseExact throw FormatException, which lands here as
                ' Date.MinValue.
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>
        ''' Date型にキャスト
        ''' </summary>
        ''' <param name="dateStr">キャスト対象</param>
        ''' <returns>Date型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function StrToDateTime(ByVal dateStr As String) As Date
            Try
                ' Empty input gives Date.MinValue, exactly as in StrToDate.
                If String.IsNullOrEmpty(dateStr) = True Then
                    Return Date.MinValue
                End If
                'フォーマットに応じて変換
                If dateStr.Length = 19 Then
                    ' "yyyy/MM/dd HH:mm:ss" is exactly 19 characters, so only a fully zero-padded
                    ' value with a single space and a 24-hour clock is accepted.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyy/MM/dd HH:mm:ss", dateFormat), MEnum.EValueType.DATETIME)
                ElseIf dateStr.Length = 14 Then
                    ' The compact 14-digit form runs year through seconds with no separators and
                    ' gets the same DATETIME regularization.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyyMMddHHmmss", dateFormat), MEnum.EValueType.DATETIME)
                End If
                Return Date.MinValue
            Catch ex As Exception
                ' A parse failure on a correctly sized string returns Date.MinValue instead of
                ' throwing.
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>
        ''' Date型にキャスト
        ''' </summary>
        ''' <param name="dateStr">キャスト対象</param>
        ''' <returns>Date型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function StrToDateMinute(ByVal dateStr As String) As Date
            Try
                If String.IsNullOrEmpty(dateStr) = True Then
                    Return Date.MinValue
                End If
                '書式が合えば返す
                If dateStr.Length = 16 Then
                    ' "yyyy/MM/dd HH:mm" has 16 characters; the parsed value always has zero
                    ' seconds because the pattern has no seconds field.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyy/MM/dd HH:mm", dateFormat), MEnum.EValueType.DATEMINUTE)
                ElseIf dateStr.Length = 12 Then
                    ' The 12-digit compact form is the same value without separators.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyyMMddHHmm", dateFormat), MEnum.EValueType.DATEMINUTE)
                End If
                Return Date.MinValue
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>
        ''' Date型にキャスト
        ''' </summary>
        ''' <param name="dateStr">キャスト対象</param>
        ''' <returns>Date型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function StrToTime(ByVal dateStr As String) As Date
            Try
                If String.IsNullOrEmpty(dateStr) = True Then
                    Return Date.MinValue
                End If
                'フォーマットに応じて変換
                If dateStr.Length = 8 Then
                    ' With a time-only pattern, ParseExact takes the date part from the current
                    ' date before Regularize with the TIME type is applied. A length of 8 here
                    ' means "HH:mm:ss", which does not clash with StrToDate's 8-digit form because
                    ' each parser is called separately.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "HH:mm:ss", dateFormat), MEnum.EValueType.TIME)
                ElseIf dateStr.Length = 6 Then
                    ' The 6-digit form such as "093000" needs the hour zero-padded; "93000" has 5
                    ' characters and falls through to Date.MinValue.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "HHmmss", dateFormat), MEnum.EValueType.TIME)
                End If
                Return Date.MinValue
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>
        ''' Date型にキャスト
        ''' </summary>
        ''' <param name="dateStr">キャスト対象</param>
        ''' <returns>Date型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function StrToMinute(ByVal dateStr As String) As Date
            Try
                If String.IsNullOrEmpty(dateStr) = True Then
                    Return Date.MinValue
                End If
                'フォーマットに応じて変換
                If dateStr.Length = 5 Then
                    ' A 5-character input such as "09:30" is parsed with the colon form. "9:30"
                    ' has only 4 characters, so it is tried against "HHmm" below, fails, and gives
                    ' Date.MinValue.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "HH:mm", dateFormat), MEnum.EValueType.MINUTE)
                ElseIf dateStr.Length = 4 Then
                    ' A 4-character input such as "0930" is the compact hour-and-minute form.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "HHmm", dateFormat), MEnum.EValueType.MINUTE)
                End If
                Return Date.MinValue
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>
        ''' Date型にキャスト
        ''' </summary>
        ''' <param name="dateStr">キャスト対象</param>
        ''' <returns>Date型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function StrToMonth(ByVal dateStr As String) As Date
            Try
                If String.IsNullOrEmpty(dateStr) = True Then
                    Return Date.MinValue
                End If
                'フォーマットに応じて変換
                If dateStr.Length = 7 Then
                    ' With no day in the pattern, ParseExact sets the day to 1 before the MONTH
                    ' regularization.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyy/MM", dateFormat), MEnum.EValueType.MONTH)
                ElseIf dateStr.Length = 6 Then
                    ' A length of 6 means year and month digits here, while in StrToTime the same
                    ' length means hours, minutes and seconds; which meaning applies depends only
                    ' on which parser the caller picks.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyyMM", dateFormat), MEnum.EValueType.MONTH)
                End If
                Return Date.MinValue
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>
        ''' Date型にキャスト
        ''' </summary>
        ''' <param name="dateStr">キャスト対象</param>
        ''' <returns>Date型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function StrToYear(ByVal dateStr As String) As Date
            Try
                If String.IsNullOrEmpty(dateStr) = True Then
                    Return Date.MinValue
                End If
                'フォーマットに応じて変換
                If dateStr.Length = 4 Then
                    ' Only a 4-digit year is accepted; month and day default to 1 in the parsed
                    ' value.
                    Return CValue.Regularize(Date.ParseExact(dateStr, "yyyy", dateFormat), MEnum.EValueType.YEAR)
                End If
                Return Date.MinValue
            Catch ex As Exception
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>
        ''' String型にキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>String型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToStr(ByVal v As Object) As String
            Try
                ' Strings are trimmed with a late-bound Trim call, so "  abc " becomes "abc";
                ' non-string values are not trimmed.
                If TypeOf v Is String Then
                    Return v.trim()
                End If
                ' For Nothing, ToString throws NullReferenceException and the catch returns "".
                ' DBNull.ToString() gives an empty string, and a number such as 12 gives "12".
                Return v.ToString()
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Double型にキャスト
        ''' </summary>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>Double型に変換した値</returns>
        ''' <remarks></remarks>
        Public Function ToDouble(ByVal v As Object) As Double
            Try
                ' The same fallback rules as ToLong apply: non-numeric or missing input gives 0,
                ' and Double keeps fractions without rounding.
                If IsNumeric(v) = True Then
                    Return CType(v, Double)
                End If
                Return 0
            Catch ex As Exception
                Return 0
            End Try
        End Function

#End Region

#Region "IValue変換"

        ''' <summary>
        ''' IValue型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <param name="valueType">値タイプ</param>
        ''' <returns>IValueにキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToValue(ByVal value As Object, ByVal valueType As MEnum.EValueType) As IValue
            ' NullToNothing runs first so a DBNull read from a data row is wrapped as Nothing; the
            ' caller-supplied valueType tags the CValue and the value is not converted here.
            Return New CValue(valueType, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのString型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのString型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToStrValue(ByVal value As Object) As IValue
            ' This wraps the raw value as the STRING type; trimming and conversion are left to
            ' CValue, as ToStr is not called here.
            Return New CValue(MEnum.EValueType.STRING, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのNUMBER型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのNUMBER型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToNumValue(ByVal value As Object) As IValue
            ' Like the other simple factories, it performs no numeric check here, so "abc" is
            ' wrapped unchanged as the NUMBER type.
            Return New CValue(MEnum.EValueType.NUMBER, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのBool型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのBool型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToBoolValue(ByVal value As Object) As IValue
            Return New CValue(MEnum.EValueType.BOOL, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのID型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのID型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToIDValue(ByVal value As Object) As IValue
            Return New CValue(MEnum.EValueType.ID, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのPOSTAL型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのPOSTAL型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToPostalValue(ByVal value As Object) As IValue
            Return New CValue(MEnum.EValueType.POSTAL, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのTIME型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのTIME型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToTimeValue(ByVal value As Object) As IValue
            ' Strings are parsed with StrToTime before wrapping, so an empty or badly formatted
            ' string such as "9:30:00" ends up as Date.MinValue, not Nothing. Non-strings,
            ' including Date values, pass through with only DBNull mapped to Nothing.
            If TypeOf value Is String Then
                Return New CValue(MEnum.EValueType.TIME, StrToTime(value))
            End If
            Return New CValue(MEnum.EValueType.TIME, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのMINUTE型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのMINUTE型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToMinuteValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Strings go through StrToMinute, so "0930" and "09:30" both wrap a parsed Date,
                ' while "9:30" wraps Date.MinValue.
                Return New CValue(MEnum.EValueType.MINUTE, StrToMinute(value))
            End If
            Return New CValue(MEnum.EValueType.MINUTE, NullToNothing(value))
        End Function
        ''' <summary>
        ''' ValueのDATE型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのDATE型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToDateValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' A date string in either the slashed or the compact form is parsed and
                ' regularized before wrapping; any other string wraps Date.MinValue.
                Return New CValue(MEnum.EValueType.DATE, StrToDate(value))
            End If
            Return New CValue(MEnum.EValueType.DATE, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのDATETIME型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのDATETIME型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToDateTimeValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Only 19-character or 14-digit strings parse; other strings wrap Date.MinValue.
                Return New CValue(MEnum.EValueType.DATETIME, StrToDateTime(value))
            End If
            Return New CValue(MEnum.EValueType.DATETIME, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのDATEMINUTE型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのDATEMINUTE型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToDateMinuteValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Strings must be 16 or 12 characters to parse; otherwise the wrapped value is
                ' Date.MinValue.
                Return New CValue(MEnum.EValueType.DATEMINUTE, StrToDateMinute(value))
            End If
            Return New CValue(MEnum.EValueType.DATEMINUTE, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのMONTH型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのMONTH型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToMonthValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Strings of 7 or 6 characters are parsed with the day fixed at 1.
                Return New CValue(MEnum.EValueType.MONTH, StrToMonth(value))
            End If
            Return New CValue(MEnum.EValueType.MONTH, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのYEAR型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのYEAR型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToYearValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Only a 4-digit string parses; any other string wraps Date.MinValue, while a
                ' boxed Date is wrapped unchanged.
                Return New CValue(MEnum.EValueType.YEAR, StrToYear(value))
            End If
            Return New CValue(MEnum.EValueType.YEAR, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのSQL型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ValueのSQL型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToSQLValue(ByVal value As Object) As IValue
            ' The value is wrapped as the SQL type with only DBNull mapped; no text is built here,
            ' unlike the ParamArray overload below.
            Return New CValue(MEnum.EValueType.SQL, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ValueのSQL型に変換
        ''' </summary>
        ''' <param name="sqlFactory">SQLファクトリ</param>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>ValueのSQL型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToSQLValue(ByVal sqlFactory As CSQLFactory, ByVal ParamArray v() As Object) As Object
            ' A CSQL is obtained from the factory with a Nothing argument, and Using disposes it
            ' once its code has been read.
            Using sql As CSQL = sqlFactory.Get(Nothing)
                ' The whole ParamArray is passed to Add as one array.
                sql.Add(v)
                ' sql.Code() is evaluated before the Using block disposes the CSQL, and the result
                ' is wrapped by the one-argument ToSQLValue overload, so the return value is an
                ' IValue even though the declared type is Object.
                Return ToSQLValue(sql.Code())
            End Using
        End Function

#End Region

#Region "IConstValue変換"

        ''' <summary>
        ''' IConstValue型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <param name="valueType">値タイプ</param>
        ''' <returns>IConstValueにキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstValue(ByVal value As Object, ByVal valueType As MEnum.EValueType) As IValue
            ' This mirrors ToValue but builds a CConstValue, with DBNull mapped to Nothing first.
            Return New CConstValue(valueType, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのString型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのString型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstStrValue(ByVal value As Object) As IValue
            Return New CConstValue(MEnum.EValueType.STRING, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのNUMBER型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのNUMBER型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstNumValue(ByVal value As Object) As IValue
            Return New CConstValue(MEnum.EValueType.NUMBER, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのBool型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのBool型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstBoolValue(ByVal value As Object) As IValue
            Return New CConstValue(MEnum.EValueType.BOOL, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのID型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのID型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstIDValue(ByVal value As Object) As IValue
            Return New CConstValue(MEnum.EValueType.ID, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのPOSTAL型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのPOSTAL型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstPostalValue(ByVal value As Object) As IValue
            Return New CConstValue(MEnum.EValueType.POSTAL, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのTIME型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのTIME型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstTimeValue(ByVal value As Object) As IValue
            ' String handling matches ToTimeValue: strings are parsed by StrToTime, so bad text
            ' becomes Date.MinValue inside the constant value.
            If TypeOf value Is String Then
                Return New CConstValue(MEnum.EValueType.TIME, StrToTime(value))
            End If
            Return New CConstValue(MEnum.EValueType.TIME, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのMINUTE型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのMINUTE型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstMinuteValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' The same 5- or 4-character rule as StrToMinute decides whether the constant
                ' holds a parsed time or Date.MinValue.
                Return New CConstValue(MEnum.EValueType.MINUTE, StrToMinute(value))
            End If
            Return New CConstValue(MEnum.EValueType.MINUTE, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのDATE型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのDATE型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstDateValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Date strings must be 10 or 8 characters to parse; other strings produce a
                ' constant holding Date.MinValue.
                Return New CConstValue(MEnum.EValueType.DATE, StrToDate(value))
            End If
            Return New CConstValue(MEnum.EValueType.DATE, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのDATETIME型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのDATETIME型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstDateTimeValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Only 19- or 14-character strings parse into the DATETIME constant.
                Return New CConstValue(MEnum.EValueType.DATETIME, StrToDateTime(value))
            End If
            Return New CConstValue(MEnum.EValueType.DATETIME, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのDATEMINUTE型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのDATEMINUTE型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstDateMinuteValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Only 16- or 12-character strings parse into the DATEMINUTE constant.
                Return New CConstValue(MEnum.EValueType.DATEMINUTE, StrToDateMinute(value))
            End If
            Return New CConstValue(MEnum.EValueType.DATEMINUTE, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのMONTH型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのMONTH型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstMonthValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Only 7- or 6-character strings parse, with the day set to 1.
                Return New CConstValue(MEnum.EValueType.MONTH, StrToMonth(value))
            End If
            Return New CConstValue(MEnum.EValueType.MONTH, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのYEAR型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのYEAR型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstYearValue(ByVal value As Object) As IValue
            If TypeOf value Is String Then
                ' Only a 4-character string parses into the YEAR constant.
                Return New CConstValue(MEnum.EValueType.YEAR, StrToYear(value))
            End If
            Return New CConstValue(MEnum.EValueType.YEAR, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのSQL型に変換
        ''' </summary>
        ''' <param name="value">キャスト対象</param>
        ''' <returns>ConstValueのSQL型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstSQLValue(ByVal value As Object) As IValue
            ' The constant SQL value holds the given text as it is, apart from DBNull mapping.
            Return New CConstValue(MEnum.EValueType.SQL, NullToNothing(value))
        End Function

        ''' <summary>
        ''' ConstValueのSQL型に変換
        ''' </summary>
        ''' <param name="sqlFactory">SQLファクトリ</param>
        ''' <param name="v">キャスト対象</param>
        ''' <returns>ConstValueのSQL型にキャストした値</returns>
        ''' <remarks></remarks>
        Public Function ToConstSQLValue(ByVal sqlFactory As CSQLFactory, ByVal ParamArray v() As Object) As Object
            ' This follows the same pattern as the ToSQLValue overload: a CSQL is taken from the
            ' factory and disposed by Using after the code is read.
            Using sql As CSQL = sqlFactory.Get(Nothing)
                sql.Add(v)
                ' The code text is wrapped by the one-argument ToConstSQLValue, so this overload
                ' returns a CConstValue typed as Object.
                Return ToConstSQLValue(sql.Code())
            End Using
        End Function

#End Region

    End Module

End Namespace
