Imports Microsoft.VisualBasic
Namespace starter
Public Module modIni
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Long
    Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Long

    Public Sub WriteRead_Value(ByVal fWrite As Boolean, ByVal s_section As String, ByVal s_key As String, ByRef s_value As String, ByVal s_default As String, ByVal file As String)
        ' if fWrite = True then it will Write_Value the info else retrieve the value into
        ' s_value

        ' Check to see if this is a Write_Value.

        Dim s_settings As String
        Dim i_pos As Integer
        Dim s_ret_string As String

        If fWrite Then ' Yes, this is a Write_Value

            WritePrivateProfileString(s_section, s_key, s_value, file)
            ' This is it for Write_Value

        Else ' No, this is a Read_Value

            ' 1. parse ini file 2. find value 3. return it
            s_settings = "                                                                                                    "
            s_ret_string = "<NOTHING>"

            ' The buffer holds 100 characters and nSize is also 100, so longer values are cut
            ' short. Keep nSize no larger than the buffer length.
            GetPrivateProfileString(s_section, s_key, s_ret_string, s_settings, 100, file)
            ' When the key is missing, the API copies the default into the buffer. The 9-character
            ' marker plus its terminating Chr(0) makes the 10 characters compared here.
            If Mid(s_settings, 1, 10) = "<NOTHING>" & Chr(0) Then
                s_value = s_default
            Else
                s_value = ""
                For i_pos = 0 To (s_settings.Length - 1)
                    ' The API ends the value with Chr(0), and the rest of the buffer is still
                    ' padding, so copying stops there.
                    If s_settings(i_pos) = Chr(0) Then Exit For
                    s_value = s_value & s_settings(i_pos)
                Next
            End If

        End If

    End Sub


    Public Sub WriteRead_Value(ByVal fWrite As Boolean, ByVal s_section As String, ByVal s_key As String, ByRef value As Integer, ByVal v_default As Integer, ByVal file As String)
        Dim s As String

        s = value
        WriteRead_Value(fWrite, s_section, s_key, s, CStr(v_default), file)
        ' Val takes only the leading number, so text with no number reads as 0.
        value = Val(s)
    End Sub

    Public Sub WriteRead_UInt64(ByVal fWrite As Boolean, ByVal s_section As String, ByVal s_key As String, ByRef value As ULong, ByVal v_default As ULong, ByVal file As String)
        Dim s As String

        s = value
        WriteRead_Value(fWrite, s_section, s_key, s, CStr(v_default), file)
        ' Val reads through a Double, which rounds values past 2^53, so whole numbers are parsed exactly.
        If Not ULong.TryParse(s.Trim(), value) Then value = Val(s)
    End Sub

    Public Sub WriteRead_Value(ByVal fWrite As Boolean, ByVal s_section As String, ByVal s_key As String, ByRef f As Boolean, ByVal v_default As Boolean, ByVal file As String)
        Dim s_v, v_d As String

        s_v = "No"
        v_d = "No"
        If f Then s_v = "Yes"
        If v_default Then v_d = "Yes"

        WriteRead_Value(fWrite, s_section, s_key, s_v, v_d, file)
        ' Any value starting with Y or y, or exactly "1", counts as True. "True" and everything
        ' else count as False.
        If s_v.ToUpper().StartsWith("Y", StringComparison.Ordinal) Or s_v = "1" Then
            f = True
        Else
            f = False
        End If

    End Sub

End Module
End Namespace
