' Wraps one VB runtime file handle for line-by-line text reading or writing. The caller sets Path
' and OpenMode, calls OpenFile, then loops ReadNext and reads Text, or sets Text and calls
' OutputLine, and finishes with CloseFile. OpenMode can change only while no file is open, and
' setting Path closes any open file. TruncateWrite deletes an existing file and then opens in
' append mode, giving a fresh file. Reads and writes share the current line in mstrCurrentLine.
Option Explicit On

Class TextFile

    Private mstrPath As String   '-- placeholder for the original path
    Private mhFile As Integer   '-- placeholder for the opened file handle
    Public Enum TextFileOpenMode
        tfOpenReadOnly = 0
        tfOpenReadWrite = 1
        tfOpenAppend = 2
        tfOpenReadOnlyExists = 3
        tfOpenTruncateWrite = 4
    End Enum
    ''' <summary>
    ''' New instances open for read and write unless OpenMode is set before OpenFile.
    ''' </summary>
    Private mlngOpenMode As TextFileOpenMode = TextFileOpenMode.tfOpenReadWrite
    Private mfIsOpen As Boolean

    '-- Variables for file reads and writes
    Private mstrCurrentLine As String

    Public Function OpenFile() As Boolean

        On Error GoTo OpenFile_Err

        ' Reopening closes the previous handle first, so one instance never holds two handles.
        If mfIsOpen Then
            FileClose(mhFile)
            mfIsOpen = False
        End If

        If mlngOpenMode = TextFileOpenMode.tfOpenTruncateWrite Then
            If Exists() Then Kill(mstrPath)
        End If

        ' FreeFile supplies the next unused runtime file number.
        mhFile = FreeFile()

        ' Open the file
        Select Case mlngOpenMode
            Case TextFileOpenMode.tfOpenReadOnly
                FileOpen(mhFile, mstrPath, Microsoft.VisualBasic.OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
            Case TextFileOpenMode.tfOpenReadWrite
                FileOpen(mhFile, mstrPath, Microsoft.VisualBasic.OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
            Case TextFileOpenMode.tfOpenAppend
                FileOpen(mhFile, mstrPath, Microsoft.VisualBasic.OpenMode.Append, OpenAccess.ReadWrite, OpenShare.LockWrite)
            Case TextFileOpenMode.tfOpenTruncateWrite
                FileOpen(mhFile, mstrPath, Microsoft.VisualBasic.OpenMode.Append, OpenAccess.ReadWrite, OpenShare.LockWrite)
            Case TextFileOpenMode.tfOpenReadOnlyExists
                ' Input mode fails when the file is missing, so OpenFile returns False for a path
                ' that does not exist.
                FileOpen(mhFile, mstrPath, Microsoft.VisualBasic.OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        End Select

        mfIsOpen = True
        OpenFile = True

OpenFile_CleanUp:
        Exit Function

OpenFile_Err:
        OpenFile = False
        Resume OpenFile_CleanUp
    End Function

    Public Sub CloseFile()
        If mfIsOpen Then FileClose(mhFile)
        mfIsOpen = False
    End Sub

    Public Function OutputLine() As Boolean

        On Error GoTo OutputLine_Err

        ' When no file is open nothing is written and the function returns its default False.
        If mfIsOpen Then
            PrintLine(mhFile, mstrCurrentLine)
            Return True
        End If

OutputLine_CleanUp:
        Exit Function

OutputLine_Err:
        Dim lngErrNum As Integer = Err.Number
        OutputLine = False
        Resume OutputLine_CleanUp
    End Function

    Public Function ReadNext() As Boolean

        On Error GoTo ReadNext_Err

        If mfIsOpen Then
            ' At end of file ReadNext returns False and Text keeps the last line read, which ends
            ' a read loop.
            If EOF(mhFile) = False Then
                mstrCurrentLine = LineInput(mhFile)
                Return True
            End If
        End If

ReadNext_CleanUp:
        Exit Function

ReadNext_Err:
        ' Both branches leave the result False, so a read past the end looks to callers the same
        ' as reaching EOF.
        Select Case Err.Number
            Case 62 ' Read past EOF. Means we've probably removed the blank last line or file is empty

            Case Else
                ReadNext = False
        End Select

        Resume ReadNext_CleanUp

    End Function

    Public Property Text() As String

        Get
            Return mstrCurrentLine
        End Get
        Set(ByVal strNew As String)
            ' Only allow line to be set if file open for output
            If mfIsOpen And (mlngOpenMode = TextFileOpenMode.tfOpenAppend Or mlngOpenMode = TextFileOpenMode.tfOpenReadWrite Or mlngOpenMode = TextFileOpenMode.tfOpenTruncateWrite) Then
                mstrCurrentLine = strNew
            End If
        End Set

    End Property

    Public ReadOnly Property EndOfFile() As Boolean

        Get
            ' Returns the default False when no file is open.
            If mfIsOpen Then
                Return EOF(mhFile)
            End If
        End Get

    End Property

    Public Property Path() As String

        Get
            Return mstrPath
        End Get
        Set(ByVal vNewValue As String)
            If mfIsOpen Then
                FileClose(mhFile)
                mfIsOpen = False
            End If
            mstrPath = vNewValue
        End Set

    End Property

    Public ReadOnly Property Handle() As Integer

        Get
            ' Returns 0 when no file is open.
            If mfIsOpen Then Return mhFile
        End Get

    End Property

    Public Property OpenMode() As TextFileOpenMode

        Get
            Return mlngOpenMode
        End Get

        Set(ByVal lngOpenMode As TextFileOpenMode)
            ' A change requested while a file is open is ignored without any error.
            If Not mfIsOpen Then mlngOpenMode = lngOpenMode
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return mfIsOpen
        End Get
    End Property

    Public Function Exists() As Boolean
        On Error Resume Next
        ' Dir returns the matching file name or an empty string, and any error counts as the file
        ' being absent.
        Exists = (Len(Dir(mstrPath)) > 0)

        If Err.Number <> 0 Then
            Exists = False
        End If
    End Function

End Class
