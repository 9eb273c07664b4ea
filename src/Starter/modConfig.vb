Namespace starter
Public Module modConfig
    ''' <summary>
    ''' Reads into a 101-space buffer with a limit of 100, so the API returns at most 99 characters
    ''' and longer values come back cut short.
    ''' </summary>
    Public Sub WriteRead_Value_w_file(ByVal fWrite As Boolean, ByVal s_section As String, ByVal s_key As String, ByRef s_value As String, ByVal s_default As String, ByVal file As String)
        If fWrite Then
            WritePrivateProfileString(s_section, s_key, s_value, file)
        Else
            s_value = Space(101)
            GetPrivateProfileString(s_section, s_key, s_default, s_value, 100, file)
            ' the value ends at the Chr(0) that the API writes; the rest is padding
            s_value = Left(s_value, InStr(s_value, Chr(0)) - 1)
        End If
    End Sub

    ''' <summary>
    ''' The number is stored as text and read back with Val, which parses leading digits: "12abc"
    ''' gives 12 and text with no leading number gives 0.
    ''' </summary>
    Public Sub WriteRead_Value_w_file(ByVal fWrite As Boolean, ByVal s_section As String, ByVal s_key As String, ByRef value As Integer, ByVal v_default As Integer, ByVal file As String)
        Dim s_value As String = value
        WriteRead_Value_w_file(fWrite, s_section, s_key, s_value, CStr(v_default), file)
        value = Val(s_value)

    End Sub

    ''' <summary>
    ''' Stored as Yes or No. On reading, any value starting with y or Y, or exactly "1", is True, so
    ''' "yes" is True while "true" is False.
    ''' </summary>
    Public Sub WriteRead_Value_w_file(ByVal fWrite As Boolean, ByVal s_section As String, ByVal s_key As String, ByRef f As Boolean, ByVal v_default As Boolean, ByVal file As String)
        Dim s_value As String = "No"
        Dim s_default As String = "No"
        If f Then s_value = "Yes"
        If v_default Then s_default = "Yes"
        WriteRead_Value_w_file(fWrite, s_section, s_key, s_value, s_default, file)
        If s_value.ToUpper().StartsWith("Y", StringComparison.Ordinal) Or s_value = "1" Then
            f = True
        Else
            f = False
        End If
    End Sub

End Module
End Namespace
