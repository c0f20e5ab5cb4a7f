Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Web

''' <summary>
''' Keeps File objects in one private Visual Basic Collection and exposes insertion by key or
''' position, lookup, removal, counting and For Each enumeration over it. The constructor creates
''' that collection and calls Expire.CheckExpire with Nothing. OnStartPage calls it again with the
''' scripting context it is given.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("cFiles_NET.cFiles")> Public Class cFiles
    Implements System.Collections.IEnumerable

    Private mCol As Collection

    ''' <summary>
    ''' When both positions are zero the file is appended; a nonzero iBefore wins over iAfter, so
    ''' Add(f, , 2, 5) inserts before item 2. An empty key adds the file without a key.
    ''' </summary>
    Public Sub Add(ByRef objFile As File, Optional ByRef sKey As String = "", _
                   Optional ByRef iBefore As Integer = 0, Optional ByRef iAfter As Integer = 0)

        If Len(sKey) = 0 Then
            If iBefore = 0 And iAfter = 0 Then
                mCol.Add(objFile)
            ElseIf iBefore = 0 Then
                mCol.Add(objFile, , , iAfter)
            Else
                mCol.Add(objFile, , iBefore)
            End If
        Else
            If iBefore = 0 And iAfter = 0 Then
                mCol.Add(objFile, sKey)
            ElseIf iBefore = 0 Then
                mCol.Add(objFile, sKey, , iAfter)
            Else
                mCol.Add(objFile, sKey, iBefore)
            End If
        End If
    End Sub

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As File
        Get
            ' vntIndexKey may be a 1-based position or a key string given to Add.
            Item = DirectCast(mCol(vntIndexKey), File)
        End Get

    End Property

    Public ReadOnly Property Count() As Integer

        Get
            Count = mCol.Count()
        End Get

    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator

    End Function

    Public Sub Remove(ByRef vntIndexKey As Object)

        mCol.Remove(vntIndexKey)

    End Sub

    Private Sub Class_Initialize()

        mCol = New Collection()

        Expire.CheckExpire(Nothing)
    End Sub
    ''' <summary>
    ''' Class_Initialize must run here, since every member uses mCol without a null check.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()

        mCol = Nothing
    End Sub

    Public Function OnStartPage(ByRef myScriptingContext As Object)
        Expire.CheckExpire(myScriptingContext)


    End Function

    Protected Overrides Sub Finalize()
        Class_Terminate()
        MyBase.Finalize()
    End Sub

End Class 'cFiles
