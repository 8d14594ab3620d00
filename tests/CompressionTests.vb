''' <summary>
''' Checks that CompressData on the COM SQLConnect object shrinks a repetitive 2,800-byte UTF-8
''' buffer and DecompressData restores it byte for byte.
''' </summary>
Public Class CompressionTests

    <Fact>
    Public Sub CompressedDataComesBackUnchanged()
        Dim Connect As Object = CreateObject("ConnectSQL.SQLConnect")
        Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(String.Concat(Enumerable.Repeat("dealing data; ", 200)))

        Dim Packed As Byte() = Connect.CompressData(Data)
        Assert.True(Packed.Length < Data.Length)
        Assert.Equal(Data, CType(Connect.DecompressData(Packed), Byte()))
    End Sub

End Class
