' Dialog for editing a zone's regex pattern, its OCR character list and its display name. The
' constructor fills the three text boxes, and the buttons append pattern fragments or whole
' alphabets to them. Each TextChanged handler copies its box into an outbound variable, so those
' variables follow every edit, including the initial fill. OK lets the dialog close only when the
' pattern compiles as a .NET Regex.
Imports DevComponents.DotNetBar
Imports System.Text.RegularExpressions

Public Class frmRegexEditor

    Private strInboundRegex As String

    Public Sub New(ByVal inString As String, inChars As String, inName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.txtRegexString.Text = inString
        Me.txtOCRChars.Text = inChars
        Me.txtZoneDisplayName.Text = inName

    End Sub

    ''' <summary>
    ''' Each pattern button appends its token at the end of the current text, with no regard to the
    ''' caret position.
    ''' </summary>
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
    ''' Appends the custom special-character text exactly as typed, so any regex metacharacters in
    ''' it keep their meaning.
    ''' </summary>
    Private Sub ButtonX3_Click(sender As Object, e As EventArgs) Handles ButtonX3.Click
        If Not txtRegexOthers.Text = "" Then
            UpdateRegexExtract(txtRegexOthers.Text)
        Else
            MsgBox("No Special Characters are defined. ")
        End If
    End Sub

    Private Sub BtnRegexBetween_Click(sender As Object, e As EventArgs) Handles btnRegexBetween.Click
        ' Builds a quantifier from the two numeric boxes, for example min 2 and max 5 give
        ' "{2,5}".
        UpdateRegexExtract("{" & NumRegexMin.Value.ToString & "," & numRegexMax.Value.ToString & "}")
    End Sub

    Private Sub BtnRegexUnl_Click(sender As Object, e As EventArgs) Handles btnRegexUnl.Click
        UpdateRegexExtract("*")
    End Sub
    Private Sub UpdateRegexExtract(inString As String)
        txtRegexString.Text += inString
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The caller should check DialogResult before it uses the outbound values, because Cancel does
    ''' not undo edits already copied out.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' Validate RegEx

        If ValidateRegex(txtRegexString.Text) = False Then
            popupWarning("The regex string is not valid: " & txtRegexString.Text)
            Exit Sub
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' An invalid pattern makes the Regex constructor throw, and that is reported as False. An
    ''' empty pattern still counts as valid.
    ''' </summary>
    Function ValidateRegex(Inpattern As String) As Boolean
        Try
            Dim isValid As Regex = New Regex(Inpattern)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub popupWarning(inString As String)

        Try
            ' The toast back colour is a shared setting, so it is set to red only for this popup
            ' and then restored to light blue.
            DevComponents.DotNetBar.ToastNotification.ToastBackColor = Color.Red

            DevComponents.DotNetBar.ToastNotification.Show(Me, inString,
                                                           My.Resources._513_light_bulb, 3000, CType(4, eToastGlowColor),
                                                           CType(4, eToastPosition))
            DevComponents.DotNetBar.ToastNotification.ToastBackColor = Color.LightBlue

        Catch ex As Exception

        End Try

    End Sub

    Private Sub frmRegexEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub txtRegexString_TextChanged(sender As Object, e As EventArgs) Handles txtRegexString.TextChanged

        ' This also runs when the constructor sets the text, so the outbound value is filled
        ' before the user edits anything.
        strOutboundRegex = txtRegexString.Text

    End Sub

    Private Sub txtOCRChars_TextChanged(sender As Object, e As EventArgs) Handles txtOCRChars.TextChanged

        strOutboundOCRChars = txtOCRChars.Text

    End Sub

    Private Sub btnAddUpper_Click(sender As Object, e As EventArgs) Handles btnAddUpper.Click

        ' Each press appends the alphabet again, so repeated presses leave duplicate characters.
        txtOCRChars.Text += "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    End Sub

    Private Sub btnAddNumeric_Click(sender As Object, e As EventArgs) Handles btnAddNumeric.Click

        txtOCRChars.Text += "0123456789"

    End Sub

    Private Sub btnLowerCase_Click(sender As Object, e As EventArgs) Handles btnLowerCase.Click

        txtOCRChars.Text += "abcdefghijklmnopqrstuvwxyz"


    End Sub

    Private Sub txtZoneDisplayName_TextChanged(sender As Object, e As EventArgs) Handles txtZoneDisplayName.TextChanged

        ' Reads Text through late binding on sender, which is the name box.
        strOutboundFieldName = sender.Text

    End Sub
End Class
