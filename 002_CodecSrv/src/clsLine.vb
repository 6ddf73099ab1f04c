''' <summary>
''' No defaults are set, so each field is Nothing until assigned.
''' </summary>
Friend Class clsLine
    Public strSpid As String
    Public strLDN As String
    Public strStatus As String
    Public strTitle As String
End Class
