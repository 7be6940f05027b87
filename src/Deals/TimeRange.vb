' Describes a weekly window of at most one day that starts on a given weekday and minute of that
' day, and tests whether a date and time falls inside it. A window whose end minute is not after
' its start runs past midnight into the next weekday, so it spans two weekdays.
' TimeRangeCollection holds a list of such windows.
Imports System.Globalization
Imports System.Collections.ObjectModel

Namespace Deals

  <Serializable()> _
  Friend Class TimeRange

    Public Shared ReadOnly MinutesPerHour As Integer = 60
    Public Shared ReadOnly MinutesPerDay As Integer = MinutesPerHour * 24

    Private m_StartDayOfWeek As DayOfWeek
    Private m_StartMinute As Integer
    Private m_EndDayOfWeek As DayOfWeek
    Private m_Length As Integer

    ''' <summary>
    ''' By default the window covers all of Sunday, from midnight for a full day.
    ''' </summary>
    Public Sub New()
      m_StartDayOfWeek = DayOfWeek.Sunday
      m_StartMinute = 0
      m_EndDayOfWeek = DayOfWeek.Sunday
      m_Length = MinutesPerDay
    End Sub

    Public Sub New(ByVal dayOfWeek As DayOfWeek, ByVal startMinute As Integer, ByVal endMinute As Integer)
      m_StartDayOfWeek = dayOfWeek
      m_StartMinute = startMinute

      ' An end at or before the start wraps past midnight: Saturday 1320 to 120 ends on Sunday ((6
      ' + 1) Mod 7 = 0) with length 1440 - (1320 - 120) = 240 minutes. Equal minutes give a full
      ' 24 hours.
      If endMinute <= startMinute Then
        m_EndDayOfWeek = CType((dayOfWeek + 1) Mod 7, DayOfWeek)
        m_Length = MinutesPerDay - (startMinute - endMinute)
      Else
        m_EndDayOfWeek = m_StartDayOfWeek
        m_Length = endMinute - startMinute
      End If
    End Sub

    Public Function IsValid(ByVal dateTime As Date) As Boolean
      Dim datePeriodBegin As Date
      Dim datePeriodEnd As Date

      ' On the start day the window opens at the start minute. A wrapping window is cut off at the
      ' next midnight here, and its remainder is checked on the end day.
      If m_StartDayOfWeek = dateTime.DayOfWeek Then
        datePeriodBegin = dateTime.Date.AddMinutes(m_StartMinute)

        If m_StartDayOfWeek = m_EndDayOfWeek Then
          datePeriodEnd = datePeriodBegin.AddMinutes(m_Length)
        Else
          datePeriodEnd = dateTime.AddDays(1).Date
        End If
      ElseIf dateTime.DayOfWeek = m_EndDayOfWeek Then
        datePeriodBegin = dateTime.Date
        ' On the end day the window closes at the start minute plus the length, counted from the
        ' previous midnight: 1320 + 240 = 1560 minutes gives 02:00 today.
        datePeriodEnd = datePeriodBegin.AddDays(-1).AddMinutes(m_StartMinute + m_Length)
      Else
        Return False
      End If

      ' The start is inclusive and the end is exclusive.
      Return datePeriodBegin <= dateTime AndAlso dateTime < datePeriodEnd
    End Function

    Public Overrides Function ToString() As String
      Dim text As String
      Dim startDayOfWeek As String = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(m_StartDayOfWeek)

      ' A range that starts at midnight and lasts a full day prints only the weekday name.
      If m_StartMinute = 0 AndAlso m_Length = MinutesPerDay Then
        text = String.Format("TimeRange: {0}", startDayOfWeek)
      Else
        ' Today's date only anchors the clock-time formatting, and the end time is the start plus
        ' the length.
        Dim startTime As Date = Date.Today.AddMinutes(m_StartMinute)

        If m_StartDayOfWeek = m_EndDayOfWeek Then
          text = String.Format("TimeRange: {0}, {1:HH':'mm}-{2:HH':'mm}", startDayOfWeek, startTime, startTime.AddMinutes(m_Length))
        Else
          Dim endDayOfWeek As String = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(m_EndDayOfWeek)
          text = String.Format("TimeRange: {0}, {1:HH':'mm} - {2}, {3:HH':'mm}", startDayOfWeek, startTime, endDayOfWeek, startTime.AddMinutes(m_Length))
        End If
      End If

      Return text
    End Function

  End Class

  <Serializable()> _
  Friend Class TimeRangeCollection
    Inherits Collection(Of TimeRange)

  End Class

End Namespace
