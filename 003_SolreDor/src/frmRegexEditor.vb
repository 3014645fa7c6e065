' Lets a user edit a regular expression, an OCR character list and a zone display name, all seeded
' through the constructor. Buttons append regex fragments or alphabet runs to the text boxes. Each
' box's TextChanged handler copies its text into an outbound variable on every edit, so those
' variables already hold edited text even if the dialog is cancelled. OK closes with
' DialogResult.OK only when the pattern compiles, so callers should decide by that result whether
' to use the outbound values.
Imports DevComponents.DotNetBar
Imports System.Text.RegularExpressions


Public Class frmRegexEditor
    Private strInboundRegex As String

    ''' <summary>
    ''' Assigning the boxes here runs their TextChanged handlers whenever the new text differs from
    ''' the current text, which seeds the outbound values from the inputs.
    ''' </summary>
    Public Sub New(inString As String, inChars As String, inName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtRegexString.Text = inString
        txtOCRChars.Text = inChars
        txtZoneDisplayName.Text = inName

    End Sub
    Private Sub BtnRegexAny_Click(sender As Object, e As EventArgs) Handles btnRegexAny.Click
        UpdateRegexExtract(".")
    End Sub

    Private Sub BtnRegexOneorMore_Click(sender As Object, e As EventArgs) Handles btnRegexOneorMore.Click
        UpdateRegexExtract("+")
    End Sub
    Private Sub BtnRegexNumbers_Click(sender As Object, e As EventArgs) Handles btnRegexNumbers.Click
        UpdateRegexExtract("[0-9]")
    End Sub

    Private Sub BtnRegexChars_Click(sender As Object, e As EventArgs) Handles btnRegexChars.Click
        UpdateRegexExtract("[a-zA-Z]")
    End Sub

    ''' <summary>
    ''' The custom text is appended unescaped, so characters such as "." or "(" act as regex syntax
    ''' rather than literals.
    ''' </summary>
    Private Sub ButtonX3_Click(sender As Object, e As EventArgs) Handles ButtonX3.Click
        If txtRegexOthers.Text <> "" Then
            UpdateRegexExtract(txtRegexOthers.Text)
        Else
            MsgBox("No Special Characters are defined. ")
        End If
    End Sub

    ''' <summary>
    ''' With whole values 2 and 5 the pattern gains "{2,5}". A reversed range such as "{5,2}" is not
    ''' checked here and is rejected only when OK validates the pattern.
    ''' </summary>
    Private Sub BtnRegexBetween_Click(sender As Object, e As EventArgs) Handles btnRegexBetween.Click
        UpdateRegexExtract("{" & NumRegexMin.Value.ToString & "," & numRegexMax.Value.ToString & "}")
    End Sub

    Private Sub BtnRegexUnl_Click(sender As Object, e As EventArgs) Handles btnRegexUnl.Click
        UpdateRegexExtract("*")
    End Sub

    ''' <summary>
    ''' Every fragment goes at the end of the pattern, never at the cursor position.
    ''' </summary>
    Private Sub UpdateRegexExtract(inString As String)
        'to add strings to the regex extraction string 
        txtRegexString.Text = txtRegexString.Text + inString
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        If ValidateRegex(txtRegexString.Text) = False Then
            popupWarning("The regex string is not valid: " & txtRegexString.Text)
        Else
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Building a Regex throws on bad syntax, so any exception counts as an invalid pattern and the
    ''' instance itself is discarded.
    ''' </summary>
    Function ValidateRegex(ByVal Inpattern As String) As Boolean
        Try
            Dim test As New System.Text.RegularExpressions.Regex(Inpattern)
            Return True
        Catch Ex As System.Exception
            Return False
        End Try

    End Function
    Private Sub popupWarning(ByVal inString As String)
        'pops up a warning message
        Try
            ' The back colour is shared by all toasts, so it is set to red for this one and reset
            ' to light blue after Show. Any exception is swallowed, leaving no message.
            ToastNotification.ToastBackColor = Color.Red
            ToastNotification.Show(Me, inString,
                My.Resources.Resources._513_light_bulb, 3000,
                eToastGlowColor.Red, eToastPosition.TopCenter)
            ToastNotification.ToastBackColor = Color.LightBlue
        Catch ex As Exception

        End Try

    End Sub

    Private Sub frmRegexEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub txtRegexString_TextChanged(sender As Object, e As EventArgs) Handles txtRegexString.TextChanged
        strOutboundRegex = txtRegexString.Text
    End Sub

    Private Sub txtOCRChars_TextChanged(sender As Object, e As EventArgs) Handles txtOCRChars.TextChanged
        strOutboundOCRChars = txtOCRChars.Text
    End Sub

    Private Sub btnAddUpper_Click(sender As Object, e As EventArgs) Handles btnAddUpper.Click
        txtOCRChars.Text = txtOCRChars.Text + "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    End Sub

    Private Sub btnAddNumeric_Click(sender As Object, e As EventArgs) Handles btnAddNumeric.Click
        txtOCRChars.Text = txtOCRChars.Text + "0123456789"
    End Sub

    Private Sub btnLowerCase_Click(sender As Object, e As EventArgs) Handles btnLowerCase.Click
        txtOCRChars.Text = txtOCRChars.Text + "abcdefghijklmnopqrstuvwxyz"
    End Sub

    Private Sub txtZoneDisplayName_TextChanged(sender As Object, e As EventArgs) Handles txtZoneDisplayName.TextChanged
        ' Here sender is txtZoneDisplayName, and its Text is read late-bound.
        strOutboundFieldName = sender.Text
    End Sub
End Class
