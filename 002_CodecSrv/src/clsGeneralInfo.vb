Friend Class clsGeneralInfo

    Public strTitle As String
    Public strValue As String
    ''' <summary>
    ''' Created per instance, so it starts empty, never Nothing.
    ''' </summary>
    Public collOptions As Collection = New Collection
    Public MasterHeading As String

End Class
