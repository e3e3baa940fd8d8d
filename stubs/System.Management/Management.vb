' Stand-in for WMI: the System.Management classes that the library calls, over the instances that
' Win32Classes reads from this machine.
Imports System.Collections

Namespace System.Management

    Public Class ManagementClass
        Implements IDisposable

        Private ReadOnly myPath As String

        Public Sub New(path As String)
            myPath = path
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Return New ManagementObjectCollection(Win32Classes.Instances(myPath))
        End Function

        ''' <summary>
        ''' Dispose does nothing here, while the real class releases the WMI object behind it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the real collection, this one has no Count and is not disposable, and its list is
    ''' already built when GetInstances returns it.
    ''' </summary>
    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly myObjects As List(Of ManagementObject)

        Friend Sub New(objects As List(Of ManagementObject))
            myObjects = objects
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return myObjects.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObject
        Public ReadOnly Property Properties As New PropertyDataCollection

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
        End Property
    End Class

    Public Class PropertyData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class PropertyDataCollection
        Implements IEnumerable

        Private ReadOnly myProperties As New List(Of PropertyData)

        Friend Sub Add(name As String, value As Object)
            myProperties.Add(New PropertyData(name, value))
        End Sub

        ''' <summary>A property the class does not have throws, as WMI's "Not found".</summary>
        Default Public ReadOnly Property Item(propertyName As String) As PropertyData
            Get
                Dim found As PropertyData = myProperties.Find(Function(p) String.Equals(p.Name, propertyName, StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ManagementException("Not found")
                Return found
            End Get
        End Property

        Public Function GetEnumerator() As PropertyDataEnumerator
            Return New PropertyDataEnumerator(myProperties)
        End Function

        Private Function GetEnumeratorOfObjects() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Class PropertyDataEnumerator
            Implements IEnumerator

            Private ReadOnly myProperties As List(Of PropertyData)
            Private myIndex As Integer = -1

            Friend Sub New(properties As List(Of PropertyData))
                myProperties = properties
            End Sub

            Public ReadOnly Property Current As PropertyData
                Get
                    Return myProperties(myIndex)
                End Get
            End Property

            Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                myIndex += 1
                Return myIndex < myProperties.Count
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                myIndex = -1
            End Sub
        End Class
    End Class

    Public Class ManagementException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
