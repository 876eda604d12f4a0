Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Ionic.Zip
''' <summary>
''' Opens a .bsupd package: a zip with a "Properties" entry (Key=Value lines, Hash and
''' SectionN=address,length in hex) and a "Binary" entry with the firmware image.
''' </summary>
Public Class BsUpdUtility
    Implements IBsUtility, IDisposable

    Private m_Zip As ZipFile
    Private m_Properties As New Dictionary(Of String, String)
    Private m_Binary As Byte()

    Public Sub New(ByVal FileName As String)
        m_Zip = ZipFile.Read(FileName)
        ' StreamReader drops a byte order mark before the first key.
        Using r As New StreamReader(New MemoryStream(ReadEntry("Properties")))
            For Each line As String In r.ReadToEnd.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = line.IndexOf("=")
                If i > 0 Then m_Properties(line.Substring(0, i).Trim) = line.Substring(i + 1).Trim
            Next
        End Using
        m_Binary = ReadEntry("Binary")
    End Sub

    Private Function ReadEntry(ByVal Name As String) As Byte()
        Using ms As New MemoryStream
            m_Zip(Name).Extract(ms)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>The hash of Binary as lower-case hex digits.</summary>
    Private Function HashOf(ByVal Algorithm As HashAlgorithm) As String
        Using Algorithm
            Return BitConverter.ToString(Algorithm.ComputeHash(m_Binary)).Replace("-", "").ToLower
        End Using
    End Function

    Public ReadOnly Property Properties As Dictionary(Of String, String) Implements IBsUtility.Properties
        Get
            Return m_Properties
        End Get
    End Property

    Public ReadOnly Property Hash As String Implements IBsUtility.Hash
        Get
            If m_Properties.ContainsKey("Hash") Then Return m_Properties("Hash")
            Return ""
        End Get
    End Property

    ''' <summary>MD5 of Binary, hex digits.</summary>
    Public ReadOnly Property HashCompute As String
        Get
            Return HashOf(MD5.Create)
        End Get
    End Property

    ''' <summary>SHA-256 of Binary, hex digits.</summary>
    Public ReadOnly Property HashComputeNew As String
        Get
            Return HashOf(SHA256.Create)
        End Get
    End Property

    ''' <summary>True when the stored Hash is the MD5 or the SHA-256 of Binary, case aside.</summary>
    Public ReadOnly Property Validate As Boolean Implements IBsUtility.Validate
        Get
            Return String.Equals(Hash, HashCompute, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Hash, HashComputeNew, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>Section0, Section1, ... in order, each the next run of Binary.</summary>
    Public ReadOnly Property Sections As Dictionary(Of Integer, Section) Implements IBsUtility.Sections
        Get
            Dim result As New Dictionary(Of Integer, Section)
            Dim offset As Integer = 0
            Dim n As Integer = 0
            While m_Properties.ContainsKey("Section" & n)
                Dim v() As String = m_Properties("Section" & n).Split(","c)
                Dim data(Convert.ToInt32(v(1).Trim, 16) - 1) As Byte
                Array.Copy(m_Binary, offset, data, 0, data.Length)
                result(n) = New Section(Convert.ToInt32(v(0).Trim, 16), data)
                offset += data.Length
                n += 1
            End While
            Return result
        End Get
    End Property

    Public ReadOnly Property Binary As Stream Implements IBsUtility.Binary
        Get
            Return New MemoryStream(m_Binary, False)
        End Get
    End Property

    ''' <summary>Writes the same entries with Hash set to HashComputeNew; False when it cannot write.</summary>
    Public Function SaveAs(ByVal FileName As String) As Object Implements IBsUtility.SaveAs
        Try
            Dim props As New StringBuilder
            For Each p As KeyValuePair(Of String, String) In m_Properties
                If p.Key <> "Hash" Then props.Append(p.Key & "=" & p.Value & vbCrLf)
            Next
            props.Append("Hash=" & HashComputeNew & vbCrLf)
            Using z As New ZipFile, f As New FileStream(FileName, FileMode.Create)
                z.AddEntry("Properties", Encoding.UTF8.GetBytes(props.ToString))
                z.AddEntry("Binary", m_Binary)
                z.Save(f)
            End Using
            Return True
        Catch ex As Exception
            Debug.Print(ex.Message)
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IBsUtility.dispose, IDisposable.Dispose
        If m_Zip IsNot Nothing Then m_Zip.Dispose()
        m_Zip = Nothing
    End Sub
End Class
