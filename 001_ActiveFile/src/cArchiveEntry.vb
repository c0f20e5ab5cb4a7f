Imports System.Runtime.InteropServices

''' <summary>
''' Keyed collection of archive entries. Each key may be used only once.
''' </summary>
<ProgId("cArchiveEntry_NET.cArchiveEntry")> _
Public Class cArchiveEntry : Implements IEnumerable

    'local variable to hold collection
    Private mvarCol As Collection

    ''' <summary>
    ''' A duplicate key makes Collection.Add raise, and nothing is added.
    ''' </summary>
    Public Function Add(ByRef oArchiveEntry As ArchiveEntry, ByRef sKey As String) As Object
        mvarCol.Add(oArchiveEntry, sKey)
    End Function

    Public Function Remove(ByRef vIndex As Object) As Object
        mvarCol.Remove(vIndex)
    End Function


    Public ReadOnly Property Count() As Integer
        Get
            'used when retrieving number of elements in the
            'collection. Syntax: Debug.Print x.Count
            Count = mvarCol.Count
        End Get
    End Property


    ''' <summary>
    ''' Accepts a 1-based position or the key given to Add. A miss raises.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vIndex As Object) As ArchiveEntry
        Get
            Item = mvarCol.Item(vIndex)
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mvarCol.GetEnumerator
    End Function

#Region "Class Events"
    Private Sub Class_Initialize()
        'creates the collection when this class is created
        mvarCol = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        'destroys collection when this class is terminated
        mvarCol = Nothing
    End Sub
#End Region

    Public Function OnStartPage(ByRef myScriptingContext) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function
End Class
