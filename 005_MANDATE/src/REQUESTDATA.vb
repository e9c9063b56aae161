' Wraps a Hashtable of request values passed to the Impl methods. Add ignores keys already
' present, the indexer overwrites or adds and reads a missing key as Nothing, and Keys returns the
' table's live key collection.
Imports System.Runtime.InteropServices
<Guid("C0F0FAE1-E8A3-4acb-A804-C8E23928C1A4"), ClassInterface(ClassInterfaceType.None), ProgId("MANDATE.REQUESTDATA")>
Public Class REQUESTDATA
    Implements _REQUESTDATA


    Dim m_hashTable As New System.Collections.Hashtable

    Public Sub Add(p_Key As Object, p_Value As Object) Implements _REQUESTDATA.Add

        ' A repeated Add keeps the first value; only the indexer replaces it.
        If (m_hashTable.ContainsKey(p_Key) = False) Then
            m_hashTable.Add(p_Key, p_Value)
        End If

    End Sub


    Default Public Property Item(p_Key As Object) As Object
        Get
            Return m_hashTable.Item(p_Key)
        End Get

        Set(p_Value As Object)
            m_hashTable.Item(p_Key) = p_Value
        End Set

    End Property
    Public ReadOnly Property Keys As Object Implements _REQUESTDATA.Keys
        Get
            Return m_hashTable.Keys
        End Get
    End Property
    Public Function ContainsKey(p_Key As Object) As Boolean Implements _REQUESTDATA.ContainsKey
        Return m_hashTable.ContainsKey(p_Key)
    End Function


End Class
