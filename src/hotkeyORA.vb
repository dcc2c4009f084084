' Polls the Windows key state to tell whether F1, Ctrl+A or Ctrl+F is pressed, independent of any
' form's key events.
Option Strict Off
Option Explicit On

Imports System

Public Class hotkeyORA

    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vKey As Integer) As Integer

    Public Shared Function KeyCheck_F1() As Boolean
        Dim iVal As Integer
        Dim intReturn As Boolean
        iVal = Keys.F1
        ' A nonzero return, such as the key being held down, converts to True.
        intReturn = GetAsyncKeyState(iVal)
        If intReturn Then

            KeyCheck_F1 = True
        Else
            KeyCheck_F1 = False
        End If
    End Function


    Public Shared Function KeyCheck_Ctrl_A() As Boolean
        Dim intCtrl, iA As Integer
        Dim intCtrlKey, intA As Boolean
        iA = Keys.A
        intCtrl = Keys.ControlKey
        If GetAsyncKeyState(intCtrl) Then
            intCtrlKey = True
        End If
        If GetAsyncKeyState(iA) Then
            intA = True
        End If
        ' Ctrl+A counts only when both separate polls gave nonzero; either key alone returns
        ' False.
        If (intCtrlKey = True And intA = True) Then
            KeyCheck_Ctrl_A = True
        Else
            KeyCheck_Ctrl_A = False
        End If
    End Function
    Public Shared Function KeyCheck_Ctrl_F() As Boolean
        Dim intCtrl, iKeyF As Integer
        Dim intCtrlKey, intF As Boolean
        iKeyF = Keys.F
        intCtrl = Keys.ControlKey
        If GetAsyncKeyState(intCtrl) Then
            intCtrlKey = True
        End If
        If GetAsyncKeyState(iKeyF) Then
            intF = True
        End If
        If (intCtrlKey And intF) Then
            KeyCheck_Ctrl_F = True
        Else
            KeyCheck_Ctrl_F = False
        End If
    End Function
End Class
