Namespace Global.PelvaVel.UserCom

    Public Class MyMsg
        ''' <summary>
        ''' Shows a Windows Forms message box. MsgBoxStyle's button, icon and default button bits
        ''' have the same values as MessageBox's, and so has the result.
        ''' </summary>
        Public Shared Function MyMsgBox(ByVal Prompt As String, ByVal Buttons As MsgBoxStyle, _
                                        ByVal Title As String, ByVal Owner As IWin32Window) As MsgBoxResult
            Return MessageBox.Show(Owner, Prompt, Title, CType(Buttons And &HF, MessageBoxButtons), _
                                   CType(Buttons And &HF0, MessageBoxIcon), CType(Buttons And &HF00, MessageBoxDefaultButton))
        End Function
    End Class

    Public Class MyWindow

        ''' <summary>
        ''' Shows a cursor (the wait cursor when Nothing) over a control (the whole application
        ''' when Nothing) until Release puts back the one that was there.
        ''' </summary>
        Public Class MouseCursor
            Dim Control As Control
            Dim OldCursor As Cursor

            Sub New(ByVal _Control As Control, ByVal _Cursor As Cursor)
                Control = _Control
                If _Cursor Is Nothing Then _Cursor = Cursors.WaitCursor
                If Control Is Nothing Then
                    OldCursor = Cursor.Current
                    Cursor.Current = _Cursor
                Else
                    OldCursor = Control.Cursor
                    Control.Cursor = _Cursor
                End If
            End Sub

            Sub Release()
                If Control Is Nothing Then
                    Cursor.Current = OldCursor
                Else
                    Control.Cursor = OldCursor
                End If
            End Sub
        End Class

    End Class

End Namespace
