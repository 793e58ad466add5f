Attribute VB_Name = "Sample"
' Saves a total and tells the user.
Public Function Total (ByVal a As Long, ByVal b As Integer) As Long
    Total = a + b
End Function

Private Sub cmdSave_Click()
    Dim n As Long
    n = Total(2, 3)
    lblResult.Caption = "Saved"
    Open App.Path & "\total.txt" For Output As #1
    Print #1, n
    Close #1
    MsgBox "Total saved"
End Sub
