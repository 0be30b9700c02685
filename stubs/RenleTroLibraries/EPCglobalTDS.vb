' Stand-in for the maker's RenleTro.RFID.EPCglobal.TDS library: only the members the Core calls.
Imports GalaxyTrack.Pridanor.TagStructure

Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>
    ''' The binary EPC of a tag, as read from its EPC memory bank.
    ''' </summary>
    Public MustInherit Class EPCEncoding

        Private ReadOnly mBytes As Byte()

        Protected Sub New(Bytes As Byte())
            mBytes = Bytes
        End Sub

        Public Function GetHexStringFull() As String
            Return BitConverter.ToString(mBytes).Replace("-", "")
        End Function

        ''' <summary>
        ''' The raw tag URI of the EPC Tag Data Standard, e.g. urn:epc:raw:96.x3074257BF7194E4000001A85.
        ''' </summary>
        Public Function GetTagUriString() As String
            Return String.Format("urn:epc:raw:{0}.x{1}", mBytes.Length * 8, GetHexStringFull())
        End Function

        ''' <summary>
        ''' The full hex string, which EPCEncodingFactory.TryParse reads back.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return GetHexStringFull()
        End Function

    End Class

    Public Class EPCEncodingFactory

        ''' <summary>
        ''' Reads EPC hex, ignoring any whitespace in it: 96 bits give a BayTag96, 128 bits a
        ''' LicensePlateTag128. Anything else gives False and leaves Tag as it was.
        ''' </summary>
        Public Shared Function TryParse(Text As String, ByRef Tag As EPCEncoding) As Boolean
            If Text Is Nothing Then Return False
            Dim Hex As New Text.StringBuilder
            For Each Digit As Char In Text
                If Not Char.IsWhiteSpace(Digit) Then Hex.Append(Digit)
            Next
            If Hex.Length <> 24 AndAlso Hex.Length <> 32 Then Return False
            Dim Bytes(Hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To Bytes.Length - 1
                If Not Byte.TryParse(Hex.ToString(2 * i, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, Bytes(i)) Then Return False
            Next
            Tag = If(Bytes.Length = 12, New BayTag96(Bytes), DirectCast(New LicensePlateTag128(Bytes), EPCEncoding))
            Return True
        End Function

    End Class

End Namespace
