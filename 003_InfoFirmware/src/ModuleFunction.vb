Imports System
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Module ModuleFunction
    ''' <summary>
    ''' Writes Bytes as Intel HEX data records of up to 16 data bytes, each addressed at Address
    ''' plus its offset; returns False on any exception.
    ''' </summary>
    Public Function WriteHex(ByVal FileName As String, ByVal Bytes As Byte(), ByVal Address As Integer) As Boolean
        Try
            Dim size As Integer, checksum As Integer
            Using f As New StreamWriter(FileName, False)
                checksum = 0
                For i = 0 To Bytes.Length - 1
                    ' A new record first closes the previous one with its checksum.
                    If (i Mod (16) = 0) Then
                        size = 16
                        If (i <> 0) Then
                            ' Checksum is the two's complement of the low byte of the sum of the
                            ' count, both address bytes, the type and the data: data 01 02 at
                            ' 0000 sum with the count 02 to 05, which gives FB.
                            checksum = CByte((&H100 - (checksum And &HFF)) And &HFF)
                            f.WriteLine("{0}", checksum.ToString("X2"))
                        End If
                        ' The last record holds only the remainder: 20 bytes give 16 then 4.
                        If (i + 16) > Bytes.Length - 1 Then size = Bytes.Length - i
                        f.Write(":{0}{1}00", size.ToString("X2"), (Address + i).ToString("X4"))
                        checksum = size + (((Address + i) >> 8) And &HFF) + ((Address + i) And &HFF)
                    End If
                    f.Write("{0}", Bytes(i).ToString("X2"))
                    checksum += Bytes(i)
                Next
                checksum = CByte((&H100 - (checksum And &HFF)) And &HFF)
                f.WriteLine("{0}", checksum.ToString("X2"))
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
