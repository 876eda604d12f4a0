''' <summary>
''' Converts firmware version data between six raw bytes, three packed integers and display text.
''' CVersion holds a version scaled by ten, a revision packing day, month and two-digit year into
''' bit fields, and a Build holding hour and minute digits one per nibble. It fills these from
''' bytes, from dotted numbers, or by parsing the text that FormatVersion produces. The Version
''' module formats those fields and renders Application.ProductVersion, whose date field uses a
''' different bit layout.
''' </summary>
Public Class CVersion
    Public version As UInt32 = 0       'vv.dd
    Public revision As UInt32 = 0      'dd.mm.yy
    Public Build As UInt32 = 0         'hmm.mm

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Needs at least six bytes, or indexing throws.
    ''' </summary>
    Public Sub New(ByVal bData() As Byte)
        version = CUInt(bData(0)) << 8 Or bData(1)
        revision = (CUInt(bData(2)) << 8 Or bData(3))
        ' Unlike the fields above, Build takes its low byte from bData(4) and its high byte from
        ' bData(5).
        Build = (CUInt(bData(5)) << 8 Or bData(4))
    End Sub

    Public ReadOnly Property ToFormat() As String
        Get
            Return FormatVersion(version, revision, Build)
        End Get
    End Property

    Public Sub SetFromBuild(ByVal FormattedVersion As String)
        Dim parts() As String = FormattedVersion.Split(".")
        version = CUInt(parts(0))
        ' Implicit string-to-number conversion, so "1.2" gives 1*10+2 = 12.
        version = version * 10 + parts(1)
        ' With only two parts, revision and Build keep their earlier values; with three, Build does.
        If parts.Length > 2 Then
            revision = CUInt(parts(2))
            If parts.Length > 3 Then Build = CUInt(parts(3))
        End If
    End Sub

    Public Sub SetFromFormat(ByVal FormattedVersion As String)
        version = 0
        revision = 0
        Build = 0
        If FormattedVersion.Length > 1 Then
            Dim parts() As String = FormattedVersion.Split(".")
            version = CUInt(parts(0))
            version = version * 10 + parts(1)
            If parts.Length > 2 Then
                Dim rev() As String = parts(2).Split(" ")
                Dim day As String = rev(0)

                ' Packs ddmmyy as year at bit 11, month at bit 7 and day in the low bits, the
                ' layout FormatVersion unpacks; "010203" gives 3<<11 + 2<<7 + 1 = 6401.
                revision = (day.Substring(4, 2) << 11) + (day.Substring(2, 2) << 7) + (day.Substring(0, 2) And &H1F)
                If rev.Length > 1 Then
                    Try
                        Dim hm() As String = rev(1).Split(":")
                        ' Each HH:MM digit fills its own nibble: "14:35" gives 0x3514, which
                        ' FormatVersion prints back as 14:35.
                        Build = (hm(0).Substring(0, 1) << 4) + hm(0).Substring(1, 1) + (hm(1).Substring(0, 1) << 12) + (hm(1).Substring(1, 1) << 8)
                    Catch ex As Exception
                        Build = 0
                        Debug.Print(ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub

End Class

Module Version

    Private Function DecodeRevision(ByVal rev As UInt16) As String
        ' Unlike CVersion, the year starts at bit 9, the month is in bits 5-8 and the day in bits
        ' 0-4, printed as yymmdd.
        Return String.Format("{0:00}{1:00}{2:00}", rev >> 9, (rev >> 5) And &HF, rev And &H1F)
    End Function

    Private Function DecodeHM(ByVal hm As UInt16) As String
        Return hm.ToString("X4")
    End Function


    Private Function GetHumanReadableVersion(ByVal ver As String, Optional ByVal Revision As Boolean = True)
        If ver Is Nothing Then Return "--"
        ' Both '.' and ',' separate fields, so the third field is the packed date and the fourth
        ' the hex-printed value.
        Dim parts() As String = ver.Replace(" ", "").Split("."c, ","c)
        Return parts(0) & "." & parts(1) & "." & DecodeRevision(UInt16.Parse(parts(2))) & IIf(Revision, "." & DecodeHM(UInt16.Parse(parts(3))), "")
    End Function

    Public ReadOnly Property HumanReadableVersionWithoutRevision() As String
        Get
            Return GetHumanReadableVersion(Application.ProductVersion, False)
        End Get
    End Property

    Public ReadOnly Property HumanReadableVersion() As String
        Get
            Return GetHumanReadableVersion(Application.ProductVersion)
        End Get
    End Property

    Public Function FormatVersion(ByVal Version As UInt32, ByVal Revision As UInt32, ByVal Build As UInt32) As String
        Dim text As String = ""
        Try
            ' A version above 99 splits into leading digits and last digit, so 123 shows as v12.3.
            text = String.Format("v{0:D2}.{1:D1}.{2:D2}{3:D2}{4:D2} {5}{6}:{7}{8}", _
                                IIf(Version > 99, Version \ 10, Version), Version Mod 10, _
                                 Revision And &H7F, (Revision >> 7) And &HF, (Revision >> 11) And &H1F, _
                                 (Build >> 4) And &HF, Build And &HF, (Build >> 12) And &HF, (Build >> 8) And &HF)
            If Build = 0 Then text = text.Substring(0, text.Length - 5) 'remove build
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
        Return text
    End Function
End Module
