Namespace Global.WelsaLio._Time

    ''' <summary>
    ''' Time-of-day conversions. Zelos keeps a time of day as the number hhmmssfff (15:30 is
    ''' 153000000, the form Times * 100000 gives) or as milliseconds since midnight.
    ''' </summary>
    Friend Module modTime

        Public Enum EnumTimeObjectType
            ''' <summary>The number hhmmssfff.</summary>
            [Integer]
            ''' <summary>The number hhmmssfff.</summary>
            LongTime
            ''' <summary>Milliseconds since midnight.</summary>
            Millisecond
            ''' <summary>Text holding the number hhmmssfff.</summary>
            [String]
            ''' <summary>A Date or TimeSpan, of which the time of day counts.</summary>
            TimeOfDay
            ''' <summary>The number hhmmssfff.</summary>
            MILI
        End Enum

        Public Enum EnumTimeFormat
            ShortTime
            Time_hh_mm_ss
        End Enum

        Public Function _ToMillisecond(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
            Dim lNumber As Long

            Select Case Type
                Case EnumTimeObjectType.Millisecond
                    Return CLng(Value)
                Case EnumTimeObjectType.TimeOfDay
                    If TypeOf Value Is TimeSpan Then Return CLng(DirectCast(Value, TimeSpan).TotalMilliseconds)
                    Return CLng(CDate(Value).TimeOfDay.TotalMilliseconds)
                Case Else
                    lNumber = CLng(Val(Value))
                    Return (lNumber \ 10000000) * 3600000 + (lNumber \ 100000 Mod 100) * 60000 + (lNumber \ 1000 Mod 100) * 1000 + lNumber Mod 1000
            End Select
        End Function

        ''' <summary>
        ''' The time as the number hhmmssfff.
        ''' </summary>
        Public Function _ToNumber(ByVal Type As EnumTimeObjectType, ByVal Value As Object) As Long
            Dim tTime As TimeSpan = TimeSpan.FromMilliseconds(_ToMillisecond(Type, Value))

            Return CLng(Math.Floor(tTime.TotalHours)) * 10000000 + tTime.Minutes * 100000 + tTime.Seconds * 1000 + tTime.Milliseconds
        End Function

        ''' <summary>
        ''' The time as text, hh:mm:ss or with ShortTime hh:mm.
        ''' </summary>
        Public Function _ToStr(ByVal Type As EnumTimeObjectType, ByVal Value As Object, Optional ByVal Format As EnumTimeFormat = EnumTimeFormat.Time_hh_mm_ss) As String
            Dim tTime As TimeSpan = TimeSpan.FromMilliseconds(_ToMillisecond(Type, Value))

            If Format = EnumTimeFormat.ShortTime Then Return tTime.ToString("hh\:mm")
            Return tTime.ToString("hh\:mm\:ss")
        End Function

    End Module

End Namespace
