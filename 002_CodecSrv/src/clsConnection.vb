''' <summary>
''' The class is Public but every field is Friend, so the fields are reachable only inside this
''' assembly.
''' </summary>
Public Class clsConnection
    Friend intConnection As modData.enumConnect
    Friend intPort As Short
    Friend boolPortUser As Boolean
    Friend strSettings As String
    Friend strSettingsCaption As String
    Friend boolSettingsUser As Boolean
    Friend boolIsChainable As Boolean
    Friend CodecType As modData.enumCodecs
    ''' <summary>
    ''' Starts at 0 for every new instance.
    ''' </summary>
    Friend RecieveFlag As Byte = 0
End Class
