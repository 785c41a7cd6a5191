''' <summary>
''' Appends text lines to a log file, but only while Enabled is True, and it starts out False.
''' Assigning FileName deletes any existing file of that name, so each new name starts an empty log.
''' Add opens, writes and closes the file on every call, using a fresh free file number. Errors such
''' as a missing file are passed over.
''' </summary>
Public Class clsLogFile
    Private lclEnabled As Boolean
    Private lclFileName As String
    Public Sub Add(ByRef vData As String)
        On Error Resume Next
        Dim FF As Short
        FF = FreeFile()
        If lclEnabled = True Then
            FileOpen(FF, lclFileName, OpenMode.Append)
            PrintLine(FF, vData)
            FileClose(FF)
        End If
    End Sub
    Public WriteOnly Property FileName() As String
        Set(ByVal vData As String)
            On Error Resume Next
            lclFileName = vData
            Kill(lclFileName)
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            On Error Resume Next
            Enabled = lclEnabled
        End Get
        Set(ByVal vData As Boolean)
            On Error Resume Next
            lclEnabled = vData
        End Set
    End Property
    Private Sub Class_Initialize_Renamed()
        On Error Resume Next
        lclEnabled = False
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
End Class
