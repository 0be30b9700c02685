' Stand-in for the maker's GalaxyTrack.Pridanor.TagStructure library: the two tag kinds the Core
' casts to, as EPCEncodingFactory gives them.
Imports RenleTro.RFID.EPCglobal.TDS

Namespace GalaxyTrack.Pridanor.TagStructure

    ''' <summary>
    ''' A 128-bit EPC.
    ''' </summary>
    Public Class LicensePlateTag128
        Inherits EPCEncoding

        Public Sub New(Bytes As Byte())
            MyBase.New(Bytes)
        End Sub

    End Class

    ''' <summary>
    ''' A 96-bit EPC.
    ''' </summary>
    Public Class BayTag96
        Inherits EPCEncoding

        Public Sub New(Bytes As Byte())
            MyBase.New(Bytes)
        End Sub

    End Class

End Namespace
