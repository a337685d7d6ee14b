Imports System.IO
Imports System.Xml.Serialization
Imports Microsoft.Practices.EnterpriseLibrary.Validation

Namespace Infrastructure.Interface

    ''' <summary>
    ''' Carries one value to event handlers. Data is fixed at construction.
    ''' </summary>
    Public Class EventArgs(Of T)
        Inherits System.EventArgs
        Public ReadOnly Data As T

        Public Sub New(ByVal data As T)
            Me.Data = data
        End Sub
    End Class

    Public Class EventArgs(Of T1, T2)
        Inherits System.EventArgs
        Public ReadOnly Data1 As T1
        Public ReadOnly Data2 As T2

        Public Sub New(ByVal data1 As T1, ByVal data2 As T2)
            Me.Data1 = data1
            Me.Data2 = data2
        End Sub
    End Class

    ''' <summary>
    ''' A List(Of T) with one extra search method; XmlSerializer reads and writes it as an ordinary
    ''' list.
    ''' </summary>
    Public Class ClientList(Of T)
        Inherits List(Of T)

        ''' <summary>
        ''' The first item whose properties named by the keys equal their values, else Nothing.
        ''' </summary>
        Public Function FindFirstInTheList(ByVal searchCriteria As Hashtable) As T
            ' Reads each named property by late binding through CallByName and compares it with
            ' Equals, so every key must match. An empty table matches the first item, and a key
            ' that names no property throws.
            Return Find(Function(item) searchCriteria.Keys.Cast(Of String).All(Function(name) Equals(CallByName(item, name, CallType.Get), searchCriteria(name))))
        End Function
    End Class

    Public Class WICValidationResult
        Inherits ValidationResult
        ''' <summary>
        ''' Values kept alongside the message.
        ''' </summary>
        Public ReadOnly Parameters As Object()

        Public Sub New(ByVal message As String, ByVal ParamArray parameters As Object())
            MyBase.New(message)
            Me.Parameters = parameters
        End Sub
    End Class

    ''' <summary>
    ''' The data files that stand in for the clinic server's database.
    ''' </summary>
    Friend Module DataFile
        Public Function Load(Of T)(ByVal path As String) As T
            ' StreamReader throws when the file is missing. The reader is closed even when
            ' deserializing fails.
            Using reader As New StreamReader(path)
                Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(reader), T)
            End Using
        End Function

        Public Sub Save(Of T)(ByVal path As String, ByVal data As T)
            ' StreamWriter creates the file, or overwrites it from the start.
            Using writer As New StreamWriter(path)
                Call New XmlSerializer(GetType(T)).Serialize(writer, data)
            End Using
        End Sub
    End Module

End Namespace
