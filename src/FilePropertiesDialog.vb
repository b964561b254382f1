' Opens the Windows shell Properties dialog for a file path by calling ShellExecuteEx with the
' "properties" verb. Show starts a new thread that fills in the SHELLEXECUTEINFO structure and
' makes the call, so the caller is not blocked while the shell works.
Option Explicit On

Imports System
Imports System.Threading

Public Class FilePropertiesDialog

    ''' <summary>
    ''' Without a charset modifier, Declare marshals the structure's strings as ANSI.
    ''' </summary>
    Private Declare Function ShellExecuteEx Lib "shell32.dll" (ByRef SEI As SHELLEXECUTEINFO) As Integer

    ''' <summary>
    ''' The field order must follow the native structure, because a Structure is laid out
    ''' sequentially when it is marshaled.
    ''' </summary>
    Private Structure SHELLEXECUTEINFO
        Dim cbSize As Integer
        Dim fMask As Integer
        Dim hwnd As IntPtr
        Dim lpVerb As String
        Dim lpFile As String
        Dim lpParameters As String
        Dim lpDirectory As String
        Dim nShow As Integer
        Dim hInstApp As IntPtr
        Dim lpIDList As IntPtr
        Dim lpClass As String
        Dim hkeyClass As IntPtr
        Dim dwHotKey As Integer
        Dim hIcon As IntPtr
        Dim hProcess As IntPtr
    End Structure

    Private Const SEE_MASK_INVOKEIDLIST As Integer = 12
    Private Const SEE_MASK_NOCLOSEPROCESS As Integer = &H40
    Private Const SEE_MASK_FLAG_NO_UI As Integer = &H400

    Private m_Thread As Threading.Thread
    Private m_File As String


    ''' <summary>
    ''' Runs on a separate thread so the caller does not wait for the shell call. Each call replaces
    ''' m_File and m_Thread, and hands its own file to its thread.
    ''' </summary>
    Public Sub Show(ByVal file As String)
        m_File = file
        m_Thread = New Thread(AddressOf t_ShowProp)
        m_Thread.Start(file)
    End Sub


    Private Sub t_ShowProp(ByVal file As Object)
        ShowFileProperties(0, CStr(file))
    End Sub

    ''' <summary>
    ''' Passing hwnd 0 gives the dialog no owner window.
    ''' </summary>
    Private Sub ShowFileProperties(ByVal hwnd As Long, ByVal File As String)
        Dim SEI As SHELLEXECUTEINFO
        SEI.lpFile = File
        SEI.hwnd = New IntPtr(hwnd)
        SEI.fMask = ((SEE_MASK_INVOKEIDLIST Or SEE_MASK_NOCLOSEPROCESS) Or SEE_MASK_FLAG_NO_UI)
        SEI.lpVerb = "properties"
        SEI.lpParameters = Chr(0)
        SEI.lpDirectory = Chr(0)
        ' The API reads cbSize to learn the structure's size, so it is taken from the marshaled
        ' layout rather than a fixed number.
        SEI.cbSize = Runtime.InteropServices.Marshal.SizeOf(SEI)
        SEI.nShow = 0
        SEI.hInstApp = 0
        SEI.lpIDList = 0
        ShellExecuteEx(SEI)
    End Sub
End Class
