' Wraps one DateTime value in late-bound helpers that read its parts, move it forward or back by
' days, months, minutes or years, and write it out through simple token formats. Option Strict is
' off, so most members return Object and take untyped arguments. Each inc or dec helper changes DT
' in place and also returns the new value.
Option Explicit On
Option Strict Off

Public Class TDateTime

    Private p_DT As DateTime
    Public Property DT() As DateTime
        Get
            Return p_DT
        End Get
        Set(ByVal Value As DateTime)
            p_DT = Value
        End Set
    End Property

    '''/// <summary>
    '''/// Speichert das Datum und die Zeit als Delphi-Datetime:
    '''/// die Ganzzahl gibt die Tage nach dem 30.12.1899 an,
    '''/// die Nachkommastellen die Zeit.
    '''/// </summary>
    Public Property DT_asDouble() As Double
        Get
            Return p_DT.ToOADate
        End Get
        Set(ByVal Value As Double)
            ' FromOADate and ToOADate convert between this double and DT, so setting either
            ' property changes what the other returns.
            p_DT = DateTime.FromOADate(Value)
        End Set
    End Property

    Function Day()
        Return DateAndTime.Day(DT)
    End Function
    Function Month()
        Return DateAndTime.Month(DT)
    End Function
    Function Year()
        Return DateAndTime.Year(DT)
    End Function

    Function Hour()
        Return DateAndTime.Hour(DT)
    End Function
    Function Minute()
        Return DateAndTime.Minute(DT)
    End Function
    Function Second()
        Return DateAndTime.Second(DT)
    End Function

    Function incDay()
        Return incDays(1)
    End Function
    Function incDays(ByVal x)
        ' DateAdd takes "d" for days, "m" for months, "n" for minutes and "yyyy" for years; the
        ' dec variants negate the count and then make the same call.
        Me.DT = DateAdd("d", x, Me.DT)
        Return Me.DT
    End Function
    Function decDay()
        Return decDays(1)
    End Function
    Function decDays(ByVal x)
        x = -1 * x
        Me.DT = DateAdd("d", x, Me.DT)
        Return Me.DT
    End Function
    Function incMonth()
        Return incMonths(1)
    End Function
    Function incMonths(ByVal x)
        ' Adding months keeps the day of the month but clamps it to the last day when the target
        ' month is shorter.
        Me.DT = DateAdd("m", x, Me.DT)
        Return Me.DT
    End Function
    Function decMonth()
        Return decMonths(1)
    End Function
    Function decMonths(ByVal x)
        x = -1 * x
        Me.DT = DateAdd("m", x, Me.DT)
        Return Me.DT
    End Function

    Function incMinute()
        Return incMinutes(1)
    End Function
    Function incMinutes(ByVal x)
        Me.DT = DateAdd("n", x, Me.DT)
        Return Me.DT
    End Function
    Function decMinute()
        Return decMinutes(1)
    End Function
    Function decMinutes(ByVal x)
        x = -1 * x
        Me.DT = DateAdd("n", x, Me.DT)
        Return Me.DT
    End Function
    Function incYear()
        Return incYears(1)
    End Function
    Function incYears(ByVal x)
        Me.DT = DateAdd("yyyy", x, Me.DT)
        Return Me.DT
    End Function
    Function decYear()
        Return decYears(1)
    End Function
    Function decYears(ByVal x)
        x = -1 * x
        Me.DT = DateAdd("yyyy", x, Me.DT)
        Return Me.DT
    End Function

    Function fd_Year()
        Return Year()
    End Function
    Function fd_Month()
        ' MonthName gives the full month name in the current culture, and it is followed by a
        ' space and the year.
        Return MonthName(Month) & " " & Year()
    End Function
    Function fd_Day()
        Return func_DateFormat(Me.DT, "dd.mm.yyyy")
    End Function
    Function fd_Minute()
        Return func_DateFormat(Me.DT, "dd.mm.yyyy - hh:nn")
    End Function
    Function fd_Second()
        Return func_DateFormat(DT, "dd.mm.yyyy - hh:nn:ss")
    End Function

    Function ft_hour()
        Return func_DateFormat(DT, "hh Uhr")
    End Function
    Function ft_minute()
        Return func_DateFormat(DT, "hh:nn")
    End Function
    Function ft_second()
        Return func_DateFormat(DT, "hh:nn:ss")
    End Function
    Private Function func_setzte_null_vor(ByVal zahl)
        ' Puts a zero in front of values below 10, so 9 becomes "09"; larger values come back
        ' unchanged.
        If zahl < 10 Then zahl = "0" & zahl
        Return zahl
    End Function
    Function func_DateFormat(ByVal zahl, ByVal format)
        Dim tmp_format = format

        ' Tokens are replaced one after another with a case-sensitive Replace, so "mm" always
        ' means the month and "nn" the minutes. These letter pairs are replaced wherever they
        ' appear in the format, literal text included. For 9:05:07, "hh:nn:ss" gives "09:05:07".
        tmp_format = Replace(tmp_format, "yyyy", DateAndTime.Year(zahl))

        tmp_format = Replace(tmp_format, "mm", func_setzte_null_vor(DateAndTime.Month(zahl)))
        tmp_format = Replace(tmp_format, "dd", func_setzte_null_vor(DateAndTime.Day(zahl)))

        tmp_format = Replace(tmp_format, "hh", func_setzte_null_vor(DateAndTime.Hour(zahl)))
        tmp_format = Replace(tmp_format, "nn", func_setzte_null_vor(DateAndTime.Minute(zahl)))
        tmp_format = Replace(tmp_format, "ss", func_setzte_null_vor(DateAndTime.Second(zahl)))

        Return tmp_format
    End Function

    Function PointString()
        Throw New Exception("TDateTime.PointString(): Nicht implementiert")
    End Function


End Class
