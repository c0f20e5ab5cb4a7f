' Holds the one or more string values submitted for a single form field. The DefaultMember
' attribute makes Item the default member. Reading the object without an index therefore yields
' all values joined into one string, and fSetMulti chooses the separator.
Imports System.Runtime.InteropServices

<ProgId("cFormValue_NET.cFormValue"), System.Reflection.DefaultMember("Item")> _
Public Class cFormValue : Implements IEnumerable

    Private mvarValues As Collection
    Private mvarMulti As Boolean

    Friend Sub fSetMulti(ByRef bFlag As Boolean)
        mvarMulti = bFlag
    End Sub

    Public Function Add(ByRef sValue As String) As Object
        mvarValues.Add(sValue)
    End Function

    Public Function Remove(ByRef vIndex As Object) As Object
        mvarValues.Remove(vIndex)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Count = mvarValues.Count
        End Get
    End Property

    ''' <summary>
    ''' With no index, the values are joined in insertion order, using ", " when mvarMulti is set
    ''' and a CR LF pair otherwise. For values a, b and c this gives "a, b, c" or a, b and c on
    ''' three lines, and an empty collection gives "". With an index, the single value at that
    ''' position or key is returned.
    ''' </summary>
    Public ReadOnly Property Item(Optional ByVal vIndex As Object = Nothing) As String
        Get
            Dim i As Short
            If IsNothing(vIndex) = True Then
                If (mvarValues.Count > 0) Then
                    Item = mvarValues.Item(1)
                    For i = 2 To mvarValues.Count
                        If mvarMulti Then
                            Item = Item + ", "
                        Else
                            Item = Item + vbCrLf
                        End If
                        Item = Item & mvarValues.Item(i)
                    Next i
                Else
                    Item = ""
                End If
            Else
                Item = mvarValues.Item(vIndex)
            End If
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mvarValues.GetEnumerator
    End Function

#Region "Class Events"
    Private Sub Class_Initialize()
        mvarValues = New Collection
        Expire.CheckExpire()
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mvarValues = Nothing
    End Sub
#End Region

    Public Function OnStartPage(ByRef myScriptingContext) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function
End Class
