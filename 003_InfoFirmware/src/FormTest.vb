' Clicking the form opens a fixed update file, shows its validation result and three hashes in
' upper case for comparison, then saves a copy.
Imports System.IO
Public Class FormTest
    Private Sub FormTest_Click(sender As Object, e As EventArgs) Handles MyBase.Click
        Using z As New BsUpdUtility("C:\Users\operator\Desktop\BN_flash.bsupd")
            ' Each later line is appended after a CrLf, so the stored hash sits above the two
            ' computed ones.
            Label1.Text = z.Validate
            Label1.Text &= vbCrLf & "File: " & z.Hash.ToUpper
            Label1.Text &= vbCrLf & "Calc: " & z.HashCompute.ToUpper
            Label1.Text &= vbCrLf & "New : " & z.HashComputeNew.ToUpper
            z.SaveAs("C:\Users\operator\Desktop\out.bsupd")
        End Using


    End Sub
    
    Private Sub FormTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub
End Class
