' Stand-in for Infragistics: the toolbars manager, its toolbars, tools and option sets.
Imports Infragistics.Win

Namespace Infragistics.Win.UltraWinToolbars
    ''' <summary>
    ''' Only two display styles are declared, while the library's enum has more values.
    ''' </summary>
    Public Enum ToolDisplayStyle
        ImageAndText
        TextOnlyAlways
    End Enum

    ''' <summary>
    ''' Only Top and Left are declared, while the library's enum also has Bottom and Right.
    ''' </summary>
    Public Enum DockedPosition
        Top
        Left
    End Enum

    Public Enum StateButtonMenuDisplayStyle
        CheckBox
    End Enum

    Public Class UltraToolbarsManager
        Inherits System.ComponentModel.Component

        Public ReadOnly Property Toolbars As ToolbarsCollection
        ' The manager's own tools; toolbars and popups hold instances of them.
        Public ReadOnly Property Tools As ToolsCollection
        Public ReadOnly Property OptionSets As New OptionSetCollection

        Public Sub New()
            Toolbars = New ToolbarsCollection(Me)
            Tools = New ToolsCollection(Me)
        End Sub
    End Class

    Public Class ToolbarsCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, UltraToolbar)

        Private ReadOnly myManager As UltraToolbarsManager

        Friend Sub New(manager As UltraToolbarsManager)
            myManager = manager
        End Sub

        ''' <summary>
        ''' Only this method links the toolbar's tools to the manager, so a toolbar put in with Add
        ''' keeps a Nothing manager and its AddTool fails, unlike UltraToolbarsManager, where any
        ''' toolbar in the collection can take tools by key.
        ''' </summary>
        Public Function AddToolbar(key As String) As UltraToolbar
            Dim toolbar As New UltraToolbar(key)
            toolbar.Tools.Manager = myManager
            Add(toolbar)
            Return toolbar
        End Function

        Protected Overrides Function GetKeyForItem(item As UltraToolbar) As String
            Return item.Key
        End Function
    End Class

    Public Class ToolbarSettings
        Public Property ToolDisplayStyle As ToolDisplayStyle
    End Class

    Public Class UltraToolbar
        Public ReadOnly Property Key As String
        Public Property IsMainMenuBar As Boolean
        Public ReadOnly Property Settings As New ToolbarSettings
        Public Property DockedPosition As DockedPosition
        Public Property Text As String
        Public Property DockedRow As Integer
        Public Property DockedColumn As Integer
        Public Property Visible As Boolean = True
        Public ReadOnly Property Tools As New ToolsCollection(Nothing)

        Public Sub New(key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class ToolsCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ToolBase)

        ' The manager whose tools AddTool takes instances of (an unknown key throws).
        Friend Property Manager As UltraToolbarsManager

        Friend Sub New(manager As UltraToolbarsManager)
            Me.Manager = manager
        End Sub

        Public Function AddTool(key As String) As ToolBase
            Dim instance As ToolBase = Manager.Tools.Item(key).CreateInstance()
            Add(instance)
            Return instance
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As ToolBase)
            MyBase.InsertItem(index, item)
            If TypeOf item Is PopupMenuTool Then DirectCast(item, PopupMenuTool).Tools.Manager = Manager
        End Sub

        Protected Overrides Function GetKeyForItem(item As ToolBase) As String
            Return item.Key
        End Function
    End Class

    Public Class SharedProps
        Public Property Caption As String
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Shortcut As Shortcut
        Public ReadOnly Property AppearancesSmall As New AppearanceHolder
    End Class

    Public Class InstanceProps
        Public Property IsFirstInGroup As Boolean
    End Class

    Public MustInherit Class ToolBase
        Public ReadOnly Property Key As String
        ' Shared by the tool and all its instances.
        Public Property SharedProps As New SharedProps
        ' Each instance's own.
        Public Property InstanceProps As New InstanceProps

        Protected Sub New(key As String)
            Me.Key = key
        End Sub

        Friend Overridable Function CreateInstance() As ToolBase
            Dim instance As ToolBase = DirectCast(MemberwiseClone(), ToolBase)
            instance.InstanceProps = New InstanceProps
            Return instance
        End Function
    End Class

    Public Class ButtonTool
        Inherits ToolBase

        Public Sub New(key As String)
            MyBase.New(key)
        End Sub
    End Class

    Public Class PopupMenuTool
        Inherits ToolBase

        ' Shared by the popup and its instances, so a child added to one shows in all.
        Public ReadOnly Property Tools As ToolsCollection

        Public Sub New(key As String)
            MyBase.New(key)
            Tools = New ToolsCollection(Nothing)
        End Sub
    End Class

    Public Class StateButtonTool
        Inherits ToolBase

        Private Class CheckState
            Public Checked As Boolean
            Public OptionSet As OptionSet
        End Class

        Private myState As New CheckState
        Public Property MenuDisplayStyle As StateButtonMenuDisplayStyle

        Public Sub New(key As String)
            MyBase.New(key)
        End Sub

        ' Checking a tool of an option set unchecks the other tools of that set.
        Public Property Checked As Boolean
            Get
                Return myState.Checked
            End Get
            Set(value As Boolean)
                If value AndAlso myState.OptionSet IsNot Nothing Then
                    For Each other As StateButtonTool In myState.OptionSet.Tools
                        If other.myState IsNot myState Then other.myState.Checked = False
                    Next
                End If
                myState.Checked = value
            End Set
        End Property

        Public Property OptionSet As OptionSet
            Get
                Return myState.OptionSet
            End Get
            Set(value As OptionSet)
                If myState.OptionSet IsNot Nothing Then myState.OptionSet.Tools.Remove(Me)
                myState.OptionSet = value
                If value IsNot Nothing Then
                    value.Tools.Add(Me)
                    If Checked Then Checked = True
                End If
            End Set
        End Property
    End Class

    Public Class OptionSet
        Public ReadOnly Property Key As String
        Friend ReadOnly Tools As New List(Of StateButtonTool)

        Public Sub New(key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class OptionSetCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, OptionSet)

        ' allowAllUp is taken and not kept: the stand-in lets every tool of a set be unchecked.
        Public Overloads Function Add(allowAllUp As Boolean, key As String) As OptionSet
            Dim newSet As New OptionSet(key)
            Add(newSet)
            Return newSet
        End Function

        Protected Overrides Function GetKeyForItem(item As OptionSet) As String
            Return item.Key
        End Function
    End Class
End Namespace
