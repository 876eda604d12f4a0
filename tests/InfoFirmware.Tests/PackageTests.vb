Imports System.Security.Cryptography
Imports Ionic.Zip

Public Class PackageTests
    ''' <summary>
    ''' The 12 bytes are split exactly by the two sections in MakePackage, which have hex lengths 8
    ''' and 4.
    ''' </summary>
    Private Shared ReadOnly Image As Byte() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}

    Private Shared Function Hex(ByVal Bytes As Byte()) As String
        Return BitConverter.ToString(Bytes).Replace("-", "")
    End Function

    ''' <summary>Writes a .bsupd with the MD5 of Image as its Hash, two sections, and Binary (Image unless given).</summary>
    Private Shared Function MakePackage(ByVal FileName As String, Optional ByVal Binary As Byte() = Nothing) As String
        Directory.CreateDirectory(Path.GetDirectoryName(FileName))
        Using z As New ZipFile
            ' The Hash is always the lowercase MD5 of Image, even when a different Binary is
            ' passed in. Section addresses and lengths are hex, so "100" means &H100.
            z.AddEntry("Properties", "Hash=" & Hex(MD5.Create.ComputeHash(Image)).ToLower & vbCrLf & "Section0=100,8" & vbCrLf & "Section1=2000,4" & vbCrLf)
            z.AddEntry("Binary", If(Binary, Image))
            z.Save(FileName)
        End Using
        Return FileName
    End Function

    Private Shared Function NewFolder() As String
        ' A GUID-named folder keeps each test's files apart.
        Return Path.Combine(Path.GetTempPath(), "bsupd" & Guid.NewGuid.ToString("N"))
    End Function

    <Fact>
    Public Sub AClickShowsTheHashesAndSavesOut()
        Dim folder As String = NewFolder()
        Directory.CreateDirectory(folder)
        ' Files named without a folder resolve against the current directory, which is set to the
        ' new temp folder.
        Environment.CurrentDirectory = folder
        MakePackage(Path.Combine(folder, "C:", "Users", "operator", "Desktop", "BN_flash.bsupd"))
        Using f As New FormTest
            f.Show()
            ' The click is sent as a press message followed by a release message at the same
            ' position, straight to the form's window target.
            Dim m As Message = Message.Create(f.Handle, &H201, New IntPtr(1), New IntPtr(&H50005))
            f.WindowTarget.OnMessage(m)
            m = Message.Create(f.Handle, &H202, IntPtr.Zero, New IntPtr(&H50005))
            f.WindowTarget.OnMessage(m)
            Dim sha As String = Hex(SHA256.Create.ComputeHash(Image))
            ' The label shows the Validate result and then the stored, MD5 and SHA-256 hashes, all
            ' in upper-case hex.
            Assert.Equal("True" & vbCrLf & "File: " & Hex(MD5.Create.ComputeHash(Image)) & vbCrLf & "Calc: " & Hex(MD5.Create.ComputeHash(Image)) & vbCrLf & "New : " & sha, f.Label1.Text)
            ' The click saved out.bsupd beside the source package.
            Using saved As New BsUpdUtility(Path.Combine(folder, "C:", "Users", "operator", "Desktop", "out.bsupd"))
                Assert.True(saved.Validate)
                ' SaveAs stores the lowercase SHA-256, so it is upper-cased before comparing, and
                ' Validate passes through its SHA-256 branch.
                Assert.Equal(sha, saved.Hash.ToUpper)
                ' SaveAs copies every property except Hash unchanged.
                Assert.Equal("2000,4", saved.Properties("Section1"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnAlteredBinaryDoesNotValidate()
        ' The shared Image is cloned so that changing the copy leaves it intact for the other
        ' tests.
        Dim altered As Byte() = CType(Image.Clone, Byte())
        altered(5) = 99
        Using z As New BsUpdUtility(MakePackage(Path.Combine(NewFolder(), "p.bsupd"), altered))
            Assert.False(z.Validate)
            ' The "missing" folder is never created, so creating the file fails and SaveAs returns
            ' False.
            Assert.False(z.SaveAs(Path.Combine(NewFolder(), "missing", "out.bsupd")))
        End Using
    End Sub

    <Fact>
    Public Sub PropertiesSectionsAndBinaryComeFromTheEntries()
        Using z As New BsUpdUtility(MakePackage(Path.Combine(NewFolder(), "p.bsupd")))
            ' Properties keeps the stored text exactly, including its lowercase hex.
            Assert.Equal(Hex(MD5.Create.ComputeHash(Image)).ToLower, z.Properties("Hash"))
            Assert.Equal("100,8", z.Properties("Section0"))
            Assert.Equal(2, z.Sections.Count)
            Assert.Equal(&H100, z.Sections(0).Address)
            ' Section0 takes the first 8 bytes, and Section1 takes the next 4.
            Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8}, z.Sections(0).Data.Select(Function(b) CInt(b)))
            Assert.Equal(&H2000, z.Sections(1).Address)
            Assert.Equal({9, 10, 11, 12}, z.Sections(1).Data.Select(Function(b) CInt(b)))
            Using ms As New MemoryStream
                ' Binary gives the whole image, not a single section.
                z.Binary.CopyTo(ms)
                Assert.Equal(Image, ms.ToArray)
            End Using
        End Using
    End Sub
End Class
