Imports System.Runtime.InteropServices

''' <summary>
''' Details of one archive entry. The entry is read-only to callers and is filled through the Friend
''' setters.
''' </summary>
<ProgId("ArchiveEntry_NET.ArchiveEntry")> _
Public Class ArchiveEntry

    'local variable(s) to hold property value(s)
    Private mvarPath As String 'local copy
    'local variable(s) to hold property value(s)
    Private mvarCompressedSize As Integer 'local copy
    'local variable(s) to hold property value(s)
    Private mvarUnCompressedSize As Integer 'local copy
    'local variable(s) to hold property value(s)
    Private mvarIsDirectory As Boolean 'local copy

    Friend Sub FSetIsDirectory(ByVal vData As Boolean)
        mvarIsDirectory = vData
    End Sub

    Public ReadOnly Property IsDirectory() As Boolean
        Get
            IsDirectory = mvarIsDirectory
        End Get
    End Property

    ''' <summary>
    ''' Sizes are 32-bit Integer values, so sizes above 2147483647 bytes cannot be held.
    ''' </summary>
    Public ReadOnly Property UnCompressedSize() As Integer
        Get
            UnCompressedSize = mvarUnCompressedSize
        End Get
    End Property

    Public ReadOnly Property CompressedSize() As Integer
        Get
            CompressedSize = mvarCompressedSize
        End Get
    End Property

    ''' <summary>
    ''' Path returns Nothing until FSetPath has been called.
    ''' </summary>
    Public ReadOnly Property Path() As String
        Get
            Path = mvarPath
        End Get
    End Property

    Friend Sub FSetUnCompressedSize(ByVal vData As Integer)
        mvarUnCompressedSize = vData
    End Sub


    Friend Sub FSetCompressedSize(ByVal vData As Integer)
        mvarCompressedSize = vData
    End Sub

    Friend Sub FSetPath(ByVal vData As String)
        mvarPath = vData
    End Sub
    Public Function OnStartPage(ByRef myScriptingContext) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function
End Class
