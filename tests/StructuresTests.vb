''' <summary>
''' Checks that each message structure marshals to its fixed size and that values survive a round
''' trip through Struct2Bytes and Bytes2Struct. Long text is cut to its field, and each structure's
''' ToString gives its fields joined by commas.
''' </summary>
Public Class StructuresTests

    <Fact>
    Public Sub MessagesHaveFixedLayouts()
        Assert.Equal(15, Marshal.SizeOf(GetType(LoginRequest)))
        ' The sizes are the sums of the fixed fields, with no padding between them.
        Assert.Equal(15 + 50 + 2 + 50 + 500, Marshal.SizeOf(GetType(LoginResponse)))
        Assert.Equal(50 + 4 + 4, Marshal.SizeOf(GetType(FileAttrb)))
        Assert.Equal(10 * 58 + 2 + 2, Marshal.SizeOf(GetType(FileAttrbs)))
        Assert.Equal(50 + 8000 + 4 + 4 + 2 + 2 + 1, Marshal.SizeOf(GetType(FileContent)))
        Assert.Equal(2, Marshal.SizeOf(GetType(NoFiles)))
        Assert.Equal(1, Marshal.SizeOf(GetType(SBSRegistry)))
        Assert.Equal(GetType(UShort), [Enum].GetUnderlyingType(GetType(MessageCodes)))

        Dim objResp As New LoginResponse
        ' The 17-character code comes back cut to the field's 15 characters.
        objResp.ClientCode = "CODE0123456789XYZ"
        objResp.ClientName = "Name"
        objResp.Product = eProduct.NOW
        objResp.ExeName = "app.exe"
        objResp.DestnPath = New String("p"c, 600)
        Dim aBytes As Byte() = Struct2Bytes(objResp)
        Assert.Equal("CODE0123456789X", System.Text.Encoding.ASCII.GetString(aBytes, 0, 15))
        ' Product sits at offset 65, just after the 15-byte code and the 50-byte name.
        Assert.Equal(CByte(eProduct.NOW), aBytes(65))
        Dim objBack As LoginResponse = Bytes2Struct(aBytes, GetType(LoginResponse))
        Assert.Equal("CODE0123456789X,Name,NOW,app.exe," & New String("p"c, 500), objBack.ToString())
    End Sub

    <Fact>
    Public Sub FileAttrbKeepsVersionAndDate()
        Dim objFile As New FileAttrb
        objFile.FileName = "a.dll"
        objFile.Version = "1.2.3.4"
        objFile.ModfDate = #3/4/2020 5:06:07 AM#
        Assert.Equal(&H4030201UI, objFile._Version)
        Dim objBack As FileAttrb = Bytes2Struct(Struct2Bytes(objFile), GetType(FileAttrb))
        Assert.Equal("1.2.3.4", objBack.Version)
        Assert.Equal("a.dll,1.2.3.4,04-Mar-20 05:06:07" & Environment.NewLine, objBack.ToString())

        Dim objFiles As New FileAttrbs
        objFiles.Data = New FileAttrb(FileAttrbs.cNOOFRECS - 1) {}
        objFiles.Data(0) = objFile
        objFiles.Product = eProduct.NEST
        objFiles.Recs = 1
        ' The first line gives the product and the record count. Each record then follows,
        ' indented six spaces.
        Assert.Equal("NEST,1" & Environment.NewLine & "      " & objFile.ToString() & Environment.NewLine, objFiles.ToString())
    End Sub

    <Fact>
    Public Sub SmallMessagesReadBack()
        Dim objContent As New FileContent
        objContent.FileName = "f.txt"
        objContent.a = New Byte(7999) {}
        objContent.SeqNo = 2
        objContent.FileSize = 9000
        objContent.NoOfBytes = 1000
        objContent.Product = eProduct.NONE
        objContent.DownloadComplete = True
        Dim objBack As FileContent = Bytes2Struct(Struct2Bytes(objContent), GetType(FileContent))
        Assert.True(objBack.DownloadComplete)
        ' DownloadComplete appears as 1 in the text.
        Assert.Equal("f.txt,2,9000,1000,NONE,1", objBack.ToString())

        Dim objReg As New SBSRegistry
        objReg.SBS = eSBS.SBS2
        Assert.Equal("SBS2", objReg.ToString())
        Dim objNone As New NoFiles
        objNone.Product = eProduct.Unknown
        Assert.Equal("Unknown", objNone.ToString())
    End Sub

End Class
