''' <summary>
''' Lists the options each codec type offers, kept in Collections rather than the fixed arrays
''' clsCodecStat uses.
''' </summary>
Friend Class clsCodecType

    Friend strCodecName As String
    Friend boolCanShareConn As Boolean
    Friend lngCodecType As modData.enumCodecs
    Friend intLines As Short
    ''' <summary>
    ''' Every Collection here is created with the instance, so it starts empty rather than Nothing;
    ''' items are indexed from 1.
    ''' </summary>
    Friend collSampleRates As New Collection
    Friend collBitrates As New Collection
    Friend collNetworkModes As New Collection
    Friend collAudioModes As New Collection
    Friend collLoopbackModes As New Collection
    Friend collConnectUsing As New Collection
    Friend collSyncStatNames As New Collection
    Friend collCompressionAlgorythms As New Collection
    Friend collAdditionalDataTypes As New Collection
    ''' <summary>
    ''' A Long here is 64 bits.
    ''' </summary>
    Friend lngStatCountTime As Long
    Friend strWebPageName As String
    Friend AutoDialListType As modData.enumAutoDialListType
End Class
