Namespace starter
Module modConf

    ''' <summary>
    ''' True makes frmMain fetch the update lists and offer Run; False fetches the start lists and
    ''' launches at once.
    ''' </summary>
    Public f_downloader As Boolean = True

    Public s_ver As String = "241216_01"

    Public Const s_list_info As String = "list.info"
    Public Const s_uri_default As String = "http://support.example:7700/files/DPC/"
    Public Const s_download_folder As String = "ValdaNia/DPC/"

    Public s_title As String = ""

    ''' <summary>
    ''' A file at this path can override the server address through its dpc/src key.
    ''' </summary>
    Public s_list_override As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/dpc.txt"
    Public s_file_ini As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/dpc.ini"

    Public g_com_port_name As String = ""
    Public g_com_port_speed As Integer = 0

    Public D_uri As String

End Module
End Namespace
