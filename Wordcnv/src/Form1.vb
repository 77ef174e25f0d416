' Keeps a public cancel flag that Button1 sets to True, for code outside the form to read.
Option Strict On


Public Class Form1
    ''' <summary>
    ''' Starts False and is never reset here, so it stays True after the first click.
    ''' </summary>
    Public Cansel_SW As Boolean

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Pic1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Cansel_SW = True
    End Sub
End Class
