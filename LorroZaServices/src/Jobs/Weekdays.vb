Imports System

Namespace Jobs
  ''' <summary>
  ''' Describes the days of the week.
  ''' </summary>
  <Flags()>
  Public Enum Weekdays As Integer

    Monday = &H1

    Tuesday = &H2

    Wednesday = &H4

    Thursday = &H8

    Friday = &H10

    Saturday = &H20

    Sunday = &H40

    ''' <summary>
    ''' Monday through Friday: 1+2+4+8+&amp;H10 = &amp;H1F (31).
    ''' </summary>
    Weekdays = &H1F

    ''' <summary>
    ''' All seven day bits are set: &amp;H7F = 127.
    ''' </summary>
    Everyday = &H7F

  End Enum

End Namespace
