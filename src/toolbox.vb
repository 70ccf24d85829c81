Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.HttpContext


Public Class toolbox

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Expects "H:mm:ss". Fewer than three parts throws IndexOutOfRangeException, and non-numeric
    ''' parts throw on conversion. Example: "14:05:00" gives "2:05 pm".
    ''' </summary>
    Public Function get_12_hour_time(source_time As String) As String

        'Split the time to allow conversion as a timespan object
        Dim time_parts As String()
        time_parts = source_time.Split(":")
        Dim user_time_span As TimeSpan = New TimeSpan(time_parts(0), time_parts(1), time_parts(2))

        'convert the user selection to a datetime object (with dummy date)
        Dim converted_time_string As String
        Dim converted_datetime As New DateTime
        converted_datetime = Nothing
        ' Added to DateTime.MinValue, so only the time is used. Hours past 23 roll into the next
        ' day: "25:00:00" gives "1:00 am".
        converted_datetime = converted_datetime.Add(user_time_span)
        converted_time_string = LCase(converted_datetime.ToString("h:mm tt"))

        Return converted_time_string
    End Function

    ''' <summary>
    ''' CDate parses with the current culture, so the input must be in a form that culture accepts.
    ''' The month name also follows that culture.
    ''' </summary>
    Public Function get_readable_time_date(source_date_time As String) As String
        Dim converted_time_string As String = CDate(source_date_time).ToString("h:mm tt")
        Dim converted_date_string As String = CDate(source_date_time).ToString("d MMMM yyyy")
        ' return to the user
        '                             4:15 pm, 3 December 2017'
        Return LCase(converted_time_string) & ", " & converted_date_string

    End Function

    ''' <summary>
    ''' Any time part is dropped; an unparsable input throws.
    ''' </summary>
    Public Function get_readable_date(source_date_time As String) As String
        ' return to the user
        '                             d MMMM yyyy
        Return CDate(source_date_time).ToString("d MMMM yyyy")
    End Function
End Class
