Imports System.Globalization

Module DateTimeModule

    ''' <summary>
    ''' Parses with InvariantCulture, so the result does not depend on the workstation's regional
    ''' settings; text that cannot be parsed throws rather than returning a default.
    ''' </summary>
    Function ConvertDate(strDate As String) As DateTime
        Dim myDateFormat As DateTime
        myDateFormat = DateTime.Parse(strDate, CultureInfo.InvariantCulture)
        Return myDateFormat

    End Function
    Function DateFromString(sDate As String) As DateTime
        Dim myDate As DateTime = DateTime.MinValue
        Try
            ' Failures are swallowed, and the caller gets DateTime.MinValue, so a MinValue result
            ' must be read as "not parsed".
            myDate = DateTime.ParseExact(sDate, GetCulturalShortDateFormat, DateTimeFormatInfo.InvariantInfo)
        Catch ex As Exception

        End Try
        Return myDate
    End Function
    Function CorrectedDate(strDate As String) As DateTime
        Dim myDate As DateTime
        Try
            ' MM needs a two-digit month, so "03/5/2024" parses but "3/5/2024" falls through to
            ' MinValue.
            myDate = DateTime.ParseExact(strDate, "MM/d/yyyy", DateTimeFormatInfo.InvariantInfo)
        Catch ex As Exception
            myDate = DateTime.MinValue
        End Try
        Return myDate
    End Function
    Function GetCulturalDateSeparator() As String
        Return CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
    End Function
    Function GetCulturalShortDateFormat(Optional corrected As Boolean = False) As String
        Dim sdf As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        If corrected Then
            sdf = sdf.ToLower
            ' Every single d is doubled only when no "dd" already exists, so a pattern never ends
            ' up with "dddd".
            If Not sdf.Contains("dd") Then
                sdf = Replace(sdf, "d", "dd")
            End If
        End If
        Return sdf
    End Function
    Function ReturnCultureString(ByVal MyDate As Date) As String
        Dim cultureString As String
        cultureString = MyDate.ToString("d", CultureInfo.CurrentCulture)
        Return cultureString
    End Function
    Function GetUSDate(ByVal MyDate As Date) As String

        Dim USString As String
        ' The parts are not zero-padded, so 5 March 2024 gives "3/5/2024".
        USString = MyDate.Month.ToString & "/" & MyDate.Day.ToString & "/" _
              & MyDate.Year.ToString
        Return USString

    End Function


End Module
