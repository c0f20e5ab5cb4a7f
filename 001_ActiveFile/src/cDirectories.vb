Imports System.Runtime.InteropServices

<ProgId("cDirectories_NET.cDirectories")> _
Public Class cDirectories : Implements IEnumerable

    'local variable to hold collection
    Private mCol As Collection

    ''' <summary>
    ''' No key is given, so paths are reached by 1-based position and the same path can be added
    ''' twice. The Directory returned is the one stored in the collection.
    ''' </summary>
    Public Function Add(ByRef Path As String) As Directory
        'create a new object
        Dim objNewMember As Directory
        objNewMember = New Directory

        'set the properties passed into the method
        objNewMember.Path = Path
        mCol.Add(objNewMember)

        'return the object created
        Add = objNewMember
    End Function

    ''' <summary>
    ''' The index is 1-based, and a position outside 1 to Count raises.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As Directory
        Get
            Item = mCol.Item(vntIndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    Public Sub Remove(ByRef vntIndexKey As Object)
        'used when removing an element from the collection
        'vntIndexKey contains either the Index or Key, which is why
        'it is declared as a Variant
        'Syntax: x.Remove(xyz)

        mCol.Remove(vntIndexKey)
    End Sub

#Region "Class Events"
    Private Sub Class_Initialize()
        'creates the collection when this class is created
        mCol = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        'destroys collection when this class is terminated
        mCol = Nothing
    End Sub
#End Region

    Public Function OnStartPage(ByRef myScriptingContext) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function

End Class
