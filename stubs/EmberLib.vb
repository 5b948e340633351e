' Stand-in for EmberLib.net (EmberLib, EmberLib.Glow): the Ember+ Glow object tree only.
' The wire encoding (BER, S101 framing, GlowReader/GlowOutput) is not rebuilt, so nothing here
' encodes or decodes bytes. GlowWalker.Walk hands each element of a container to the matching
' On* method with its path, recursing into nodes.
Namespace Global.EmberLib

    ''' <summary>An element of the tree; a plain node has no children.</summary>
    Public MustInherit Class EmberNode
        Implements IEnumerable(Of EmberNode)

        ''' <summary>Orders the fields of an element: 0 number/path, 1 contents, 2 children.</summary>
        Public Tag As Integer
        Public Property Parent As EmberContainer

        Public Overridable Function GetEnumerator() As IEnumerator(Of EmberNode) Implements IEnumerable(Of EmberNode).GetEnumerator
            Return Enumerable.Empty(Of EmberNode)().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class EmberLeaf
        Inherits EmberNode
        Public Sub New(tag As Integer)
            Me.Tag = tag
        End Sub
    End Class

    Public Class EmberContainer
        Inherits EmberNode

        Private ReadOnly _nodes As New List(Of EmberNode)

        Public Sub New(Optional tag As Integer = 0)
            Me.Tag = tag
        End Sub

        ''' <summary>Adds node after the last child whose tag is not greater (stable by tag).</summary>
        Public Sub Insert(node As EmberNode)
            node.Parent = Me
            Dim i As Integer = _nodes.Count
            While i > 0 AndAlso _nodes(i - 1).Tag > node.Tag
                i -= 1
            End While
            _nodes.Insert(i, node)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator(Of EmberNode)
            Return _nodes.GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Global.EmberLib.Glow

    Public MustInherit Class GlowContainer
        Inherits EmberContainer
    End Class

    Public MustInherit Class GlowElementCollectionBase
        Inherits GlowContainer
    End Class

    Public Class GlowElementCollection
        Inherits GlowElementCollectionBase
        Public Sub New()
            Tag = 2
        End Sub
    End Class

    Public Class GlowRootElementCollection
        Inherits GlowElementCollectionBase
        Public Shared Function CreateRoot() As GlowRootElementCollection
            Return New GlowRootElementCollection()
        End Function
    End Class

    Public Class GlowCommand
        Inherits GlowContainer
        Public Property Number As Integer
        Public Sub New(number As Integer)
            Me.Number = number
        End Sub
    End Class

    Public Class GlowMinMax
        Protected _value As Object
        Public Overrides Function ToString() As String
            Return If(_value Is Nothing, "", _value.ToString())
        End Function
    End Class

    Public Class GlowValue
        Inherits GlowMinMax
        ''' <summary>
        ''' Only Boolean and String values can be built here. An Ember+ Glow value may also be an
        ''' integer, a real or octets, and this stub cannot hold those.
        ''' </summary>
        Public Sub New(value As Boolean)
            _value = value
        End Sub
        Public Sub New(value As String)
            _value = value
        End Sub
        Public ReadOnly Property [Boolean] As Boolean
            Get
                Return TypeOf _value Is Boolean AndAlso CBool(_value)
            End Get
        End Property
        Public ReadOnly Property [String] As String
            Get
                Return TryCast(_value, String)
            End Get
        End Property
    End Class

    ''' <summary>Node, parameter and the like: number or path, then contents, then children.</summary>
    Public MustInherit Class GlowElement
        Inherits GlowContainer

        Public Property Children As GlowElementCollection
        Private _contents As EmberContainer

        Protected Sub New()
            Insert(New EmberLeaf(0))
        End Sub

        ''' <summary>A contents set appears once any content field is set.</summary>
        Protected Sub Touch()
            If _contents Is Nothing Then
                _contents = New EmberContainer(1)
                Insert(_contents)
            End If
        End Sub

        Public Function EnsureChildren() As GlowElementCollection
            If Children Is Nothing Then
                Children = New GlowElementCollection()
                Insert(Children)
            End If
            Return Children
        End Function
    End Class

    Public MustInherit Class GlowNodeBase
        Inherits GlowElement
        Private _identifier As String
        Private _description As String
        Public Property Identifier As String
            Get
                Return _identifier
            End Get
            Set(value As String)
                Touch() : _identifier = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                Touch() : _description = value
            End Set
        End Property
    End Class

    Public Class GlowNode
        Inherits GlowNodeBase
        Public ReadOnly Property Number As Integer
        Public Sub New(number As Integer)
            Me.Number = number
        End Sub
    End Class

    Public Class GlowQualifiedNode
        Inherits GlowNodeBase
        Public ReadOnly Property Path As Integer()
        Public Sub New(path As Integer())
            Me.Path = path
        End Sub
    End Class

    Public MustInherit Class GlowParameterBase
        Inherits GlowNodeBase
        Private _value As GlowValue
        Private _access As Integer
        Public Property Value As GlowValue
            Get
                Return _value
            End Get
            Set(value As GlowValue)
                Touch() : _value = value
            End Set
        End Property
        Public Property Access As Integer
            Get
                Return _access
            End Get
            Set(value As Integer)
                Touch() : _access = value
            End Set
        End Property
    End Class

    Public Class GlowParameter
        Inherits GlowParameterBase
        Public ReadOnly Property Number As Integer
        Public Sub New(number As Integer)
            Me.Number = number
        End Sub
    End Class

    Public Class GlowQualifiedParameter
        Inherits GlowParameterBase
        Public ReadOnly Property Path As Integer()
        Public Sub New(path As Integer())
            Me.Path = path
        End Sub
    End Class

    ''' <summary>
    ''' Ember+ matrices, functions and templates carry a number or path and contents of their own.
    ''' Here these three classes add nothing to GlowElement, so GlowWalker.PathOf returns the
    ''' parent's path for them, and OnMatrix, OnFunction and OnTemplate receive that path.
    ''' </summary>
    Public Class GlowMatrixBase
        Inherits GlowElement
    End Class

    Public Class GlowFunctionBase
        Inherits GlowElement
    End Class

    Public Class GlowTemplateBase
        Inherits GlowElement
    End Class

    Public Class GlowStreamEntry
        Inherits GlowContainer
    End Class

    Public Class GlowInvocationResult
        Inherits GlowContainer
    End Class

    Public MustInherit Class GlowWalker

        Public Sub Walk(glow As GlowContainer)
            If TypeOf glow Is GlowElementCollectionBase Then
                WalkChildren(glow, New Integer() {})
            Else
                Visit(glow, New Integer() {})
            End If
        End Sub

        Private Sub WalkChildren(collection As GlowContainer, path As Integer())
            For Each child As EmberNode In collection.ToList()
                If TypeOf child Is GlowContainer Then Visit(CType(child, GlowContainer), path)
            Next
        End Sub

        Private Shared Function PathOf(glow As GlowContainer, parentPath As Integer()) As Integer()
            If TypeOf glow Is GlowQualifiedNode Then Return CType(glow, GlowQualifiedNode).Path
            If TypeOf glow Is GlowQualifiedParameter Then Return CType(glow, GlowQualifiedParameter).Path
            If TypeOf glow Is GlowNode Then Return parentPath.Concat({CType(glow, GlowNode).Number}).ToArray()
            If TypeOf glow Is GlowParameter Then Return parentPath.Concat({CType(glow, GlowParameter).Number}).ToArray()
            Return parentPath
        End Function

        Private Sub Visit(glow As GlowContainer, parentPath As Integer())
            Dim path As Integer() = PathOf(glow, parentPath)
            If TypeOf glow Is GlowCommand Then
                OnCommand(CType(glow, GlowCommand), path)
            ElseIf TypeOf glow Is GlowParameterBase Then
                OnParameter(CType(glow, GlowParameterBase), path)
            ElseIf TypeOf glow Is GlowNodeBase Then
                OnNode(CType(glow, GlowNodeBase), path)
                If CType(glow, GlowNodeBase).Children IsNot Nothing Then WalkChildren(CType(glow, GlowNodeBase).Children, path)
            ElseIf TypeOf glow Is GlowMatrixBase Then
                OnMatrix(CType(glow, GlowMatrixBase), path)
            ElseIf TypeOf glow Is GlowFunctionBase Then
                OnFunction(CType(glow, GlowFunctionBase), path)
            ElseIf TypeOf glow Is GlowTemplateBase Then
                OnTemplate(CType(glow, GlowTemplateBase), path)
            ElseIf TypeOf glow Is GlowStreamEntry Then
                OnStreamEntry(CType(glow, GlowStreamEntry))
            ElseIf TypeOf glow Is GlowInvocationResult Then
                OnInvocationResult(CType(glow, GlowInvocationResult))
            ElseIf TypeOf glow Is GlowElementCollectionBase Then
                WalkChildren(glow, path)
            End If
        End Sub

        Protected MustOverride Sub OnCommand(glow As GlowCommand, path As Integer())
        Protected MustOverride Sub OnNode(glow As GlowNodeBase, path As Integer())
        Protected MustOverride Sub OnParameter(glow As GlowParameterBase, path As Integer())
        Protected MustOverride Sub OnMatrix(glow As GlowMatrixBase, path As Integer())
        Protected MustOverride Sub OnFunction(glow As GlowFunctionBase, path As Integer())
        Protected MustOverride Sub OnTemplate(glow As GlowTemplateBase, path As Integer())
        Protected MustOverride Sub OnStreamEntry(glow As GlowStreamEntry)
        Protected MustOverride Sub OnInvocationResult(glow As GlowInvocationResult)
    End Class

End Namespace
