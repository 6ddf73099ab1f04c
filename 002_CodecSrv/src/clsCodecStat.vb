''' <summary>
''' Per-codec status record; array fields are sized here, but their elements stay Nothing until a
''' module assigns them.
''' </summary>
Friend Class clsCodecStat
    'Values initialised by Modules
    '=============================
    Friend enmCodecType As modData.enumCodecs
    Friend strSampleRate As String
    Friend strBitrate As String
    Friend intNumLines As Short
    ''' <summary>
    ''' Fifteen slots, indices 0 to 14, each Nothing until a clsLine is stored.
    ''' </summary>
    Friend arrayLines(14) As clsLine
    Friend arraySyncStat(4) As clsGeneralInfo
    Friend strSoftRevision As String
    Friend strCPUSpeedialPath As String
    ''' <summary>
    ''' Created with each instance, unlike the array elements, so its fields can be set without a
    ''' New.
    ''' </summary>
    Friend clsGenNetworkMode As New clsGeneralInfo
    Friend arrayCompressionTypes(4) As clsGeneralInfo
    Friend arrayAudioMode(4) As clsGeneralInfo
    Friend arrayLoopback(4) As clsGeneralInfo
    Friend arrayDataSettings(19) As clsGeneralInfo
    Friend intSharingIndex As Short
    ''' <summary>
    ''' Declared without bounds, so it is Nothing until an array is assigned.
    ''' </summary>
    Friend arrayCodecAutodialNames() As String
    Friend AutoDialListType As modData.enumAutoDialListType
End Class
