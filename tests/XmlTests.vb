Imports System.IO
Imports System.Xml.Serialization
Imports Xunit

Public Class XmlTests

    ''' <summary>
    ''' Serializes with XmlSerializer into a string, giving the XML text that XMLToStruct parses
    ''' back.
    ''' </summary>
    Private Shared Function Serialize(Of T)(Value As T) As String
        Dim Writer As New StringWriter
        Dim Serializer As New XmlSerializer(GetType(T))
        Serializer.Serialize(Writer, Value)
        Return Writer.ToString
    End Function

    <Fact>
    Public Sub XMLToStruct_Restores_Encoded_Software_Records()
        ' Sent(1) declares two records, indices 0 and 1.
        Dim Sent(1) As SOLMEREN.SW_Rec_Type
        Sent(0).DisplayName = "Tom & Jerry <""Edition""> 'x'"
        Sent(1).Publisher = "A&B"
        For I As Integer = 0 To 1
            ' Encodes the fields in place. As the expected value below shows, & becomes xFABC1, <
            ' xFABC2, > xFABC3, ' xFABC4 and " xFABC5, so the text holds none of these characters.
            XML.XML_Encode_String(Sent(I).DisplayName)
            XML.XML_Encode_String(Sent(I).Publisher)
        Next
        Assert.Equal("Tom xFABC1 Jerry xFABC2xFABC5EditionxFABC5xFABC3 xFABC4xxFABC4", Sent(0).DisplayName)

        ' XMLToStruct must both deserialize the array and reverse the encoding, restoring the
        ' original strings.
        Dim Got As SOLMEREN.SW_Rec_Type() = XML.XMLToStruct(Serialize(Sent), GetType(SOLMEREN.SW_Rec_Type()))

        Assert.Equal(2, Got.Length)
        Assert.Equal("Tom & Jerry <""Edition""> 'x'", Got(0).DisplayName)
        Assert.Equal("A&B", Got(1).Publisher)
    End Sub

End Class
