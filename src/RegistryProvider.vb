' Serves an Ember+ (Glow) tree of delay units to one connected client and applies that client's
' writes to those units. ReadGlow builds a Walker for each incoming Glow container, re-raises the
' walker's events as the provider's own, and walks the container. The walker answers directory
' commands by building a tree: a root node, one node per delay unit numbered by playerid, Controls
' and Status branches, and finally their parameters. It handles qualified parameter writes by
' passing control flags or a delay time to the unit and echoing a reply, and it keeps status
' subscriptions in the client's subscribed list. A nested Item type maps a registry tree, rooted
' at the current-user hive, onto 1-based Glow numbers with lazily cached children.
Imports System.Diagnostics.CodeAnalysis
Imports EmberLib
Imports EmberLib.Glow
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports log4net

Public Class RegistryProvider


    ''' <summary>
    ''' A fresh root Item and Walker are made on every call, so handlers attached here never pile up
    ''' across containers; the walker shares the caller's delayunits list, so delay changes it makes
    ''' land on the caller's units.
    ''' </summary>
    Public Sub ReadGlow(glow As GlowContainer, client As EmberClient, delayunits As List(Of TZDUnit), logger As ILog)
        Dim rootItem As Item = New Item(Nothing, _rootKey.Name, False, _rootKey)
        Dim glowWalker As New Walker(Me, client, rootItem, delayunits, logger)
        AddHandler glowWalker.RaiseCommand, AddressOf RaiseCommand
        ' StaticControl from the walker is forwarded unchanged as the provider's _StaticControl
        ' event.
        AddHandler glowWalker.StaticControl, Sub(path As Integer(), value As GlowValue) RaiseEvent _StaticControl(path, value)
        glowWalker.Walk(glow)
    End Sub

    ''' <summary>
    ''' Public so the walker's RaiseCommand event can be wired straight to it; it only re-raises the
    ''' path as _RaiseCommand.
    ''' </summary>
    Public Sub RaiseCommand(ByVal path As Integer())
        RaiseEvent _RaiseCommand(path)
    End Sub

    ''' <summary>
    ''' Subkeys come first, then values, each sorted by name, so the position in this array is what
    ''' a 1-based Glow number selects. For example, with subkeys B, A and value x, number 1 is A, 2
    ''' is B and 3 is x.
    ''' </summary>
    Private Shared Function GetSubItems(item As Item) As Item()
        Dim subKeys As String() = item.Key.GetSubKeyNames()
        Dim valueNames As String() = item.Key.GetValueNames()
        Return subKeys.OrderBy(Function(keyName As String) keyName).Select(Function(keyName As String) New Item(item, keyName, False, Nothing)) _
                      .Concat(valueNames.OrderBy(Function(valueName As String) valueName).Select(Function(valueName As String) New Item(item, valueName, True, Nothing))).ToArray()
    End Function

    Public Event _RaiseCommand(path As Integer())
    Public Event _StaticControl(path As Integer(), value As GlowValue)

    ''' <summary>
    ''' Lazily opened view of one registry key or value, linked to its parent so paths and
    ''' identifiers can be rebuilt upward.
    ''' </summary>
    Public Class Item

        Public Sub New(parent As Item, name As String, isValue As Boolean, key As RegistryKey)
            Me.Parent = parent
            Me.Name = name
            Me.IsValue = isValue
            Me.Key = key
        End Sub
        ''' <summary>
        ''' Replaces Key with the named subkey of the parent's key; the root has no parent, so its
        ''' key is kept as given. Registry OpenSubKey yields Nothing when the subkey does not exist.
        ''' </summary>
        Public Overloads Sub Open(isWriteable As Boolean)
            If (Me.Parent IsNot Nothing) Then
                Me.Key = Parent.Key.OpenSubKey(Me.Name, isWriteable)
            End If
        End Sub
        ''' <summary>
        ''' Closes only the key this item holds; CloseItem walks the parents.
        ''' </summary>
        Public Overloads Sub Close()
            If (Me.Key IsNot Nothing) Then
                Me.Key.Close()
            End If
        End Sub
        Public Property Parent As Item
        Public Property Name As String
        Public Property IsValue As Boolean

        Public Property Key As RegistryKey
        Public Property Children As Item()

        ''' <summary>
        ''' Computed once and cached. An empty name becomes "__default", a name not starting with a
        ''' letter or underscore gets a leading underscore, and slashes become underscores, so
        ''' "3a/b" gives "_3a_b".
        ''' </summary>
        Public ReadOnly Property Identifier As String
            Get
                If (_ident Is Nothing) Then
                    _ident = Me.Name
                    If (String.IsNullOrEmpty(_ident)) Then
                        _ident = "__default"
                    Else
                        If (Not Char.IsLetter(_ident(0)) AndAlso (_ident(0) <> "_"c)) Then
                            _ident = "_" + _ident
                        End If
                        ' Replace invalid identifier characters.
                        _ident = _ident.Replace("/"c, "_"c)
                    End If
                End If
                Return _ident
            End Get
        End Property
        ''' <summary>
        ''' Joins identifiers from this item up to, but not including, the root with backslashes, so
        ''' a value "x/y" under key "Soft" under the root gives "Soft\x_y". The root itself yields
        ''' an empty string.
        ''' </summary>
        Public ReadOnly Property IdentPath As String
            Get
                If (_identPath Is Nothing) Then
                    Dim parts As LinkedList(Of String) = New LinkedList(Of String)()
                    Dim current As Item = Me

                    While (current.Parent IsNot Nothing)
                        parts.AddFirst(current.Identifier)
                        current = current.Parent
                    End While

                    _identPath = String.Join("\", parts)
                End If

                Return _identPath
            End Get
        End Property

        Private _identPath As String
        Private _ident As String
    End Class


    ''' <summary>
    ''' Root of every Item tree built by ReadGlow.
    ''' </summary>
    Private _rootKey As RegistryKey = Registry.CurrentUser
    Private _streamIdentifiers As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()


    ''' <summary>
    ''' Glow walker created per container. Its overrides build replies into fresh root collections
    ''' and write them straight to the client it was given.
    ''' </summary>
    Public Class Walker
        Inherits GlowWalker

        Public Sub New(registry As RegistryProvider, client As EmberClient, rootItem As Item, ByVal delayunits As List(Of TZDUnit), ByVal logger As ILog)
            _registry = registry
            _client = client
            _rootItem = rootItem
            Me.delayunits = delayunits
            Me.logger = logger
        End Sub

        ''' <summary>
        ''' Only command number 32, logged as GetDirectory, is answered, and the reply depth follows
        ''' the request path length. A length of 0 returns the single root node, 1 lists units, 2
        ''' returns one unit's two branches, 3 returns one branch's parameters, and longer paths get
        ''' no reply.
        ''' </summary>
        Protected Overrides Sub OnCommand(glow As GlowCommand, path As Integer())
            If glow.Number = 32 Then

                logger.Info("Ember+ GetDirectory - Client: " & _client.Socket.RemoteEndPoint.ToString)

                If Enumerable.Count(path) = 0 Then

                    Dim root As Object = GlowRootElementCollection.CreateRoot()
                    Dim node As Object = New GlowNode(1)
                    node.Identifier = "DordaTro TZDS"

                    node.EnsureChildren()

                    root.Insert(node)
                    node.EnsureChildren()

                    _client.Write(root)
                ElseIf Enumerable.Count(path) = 1 Then

                    ' Each unit node is numbered by its playerid, so directory paths and parameter
                    ' paths use playerid in position 1, not the list index.
                    Dim root As Object = GlowRootElementCollection.CreateRoot()
                    Dim node As Object = New GlowNode(1)
                    node.Identifier = "DordaTro TZDS"
                    node.EnsureChildren()


                    For i As Integer = 0 To delayunits.Count - 1
                        Dim unitNode As New GlowNode(delayunits(i).playerid)
                        unitNode.Identifier = delayunits(i).TZDUnitName
                        unitNode.EnsureChildren()
                        node.Children.Insert(unitNode)

                    Next

                    root.Insert(node)
                    node.EnsureChildren()

                    _client.Write(root)

                ElseIf Enumerable.Count(path) = 2 Then
                    Dim root As Object = GlowRootElementCollection.CreateRoot()
                    Dim node As Object = New GlowNode(1)
                    node.Identifier = "DordaTro TZDS"
                    node.EnsureChildren()

                    'Return the related Delayunit...
                    Dim unit As TZDUnit = delayunits.Find(Function(x) x.playerid = path(1))
                    ' An unknown playerid ends handling with no reply to the client.
                    If unit Is Nothing Then Return
                    Dim unitNode As New GlowNode(unit.playerid)
                    unitNode.Identifier = unit.TZDUnitName
                    unitNode.EnsureChildren()
                    node.Children.Insert(unitNode)

                    'add the control node...
                    Dim controlnode As New GlowNode(1)
                    ' Branch numbers 1 and 2 are what OnParameter later checks in path position 2
                    ' to tell control writes from status subscriptions.
                    controlnode.Identifier = "Controls"
                    controlnode.EnsureChildren()
                    Dim statusnode As New GlowNode(2)
                    statusnode.Identifier = "Status"
                    statusnode.EnsureChildren()

                    unitNode.Children.Insert(controlnode)
                    unitNode.Children.Insert(statusnode)

                    root.Insert(node)

                    _client.Write(root)

                ElseIf Enumerable.Count(path) = 3 Then
                    ' Same unit and branch skeleton as the previous case, with parameters then
                    ' added to the branch named by path(2); any other branch number returns the
                    ' skeleton with empty branches.
                    Dim root As Object = GlowRootElementCollection.CreateRoot()
                    Dim node As Object = New GlowNode(1)
                    node.Identifier = "DordaTro TZDS"
                    node.EnsureChildren()

                    'Return the related Delayunit...
                    Dim unit As TZDUnit = delayunits.Find(Function(x) x.playerid = path(1))
                    If unit Is Nothing Then Return
                    Dim unitNode As New GlowNode(unit.playerid)
                    unitNode.Identifier = unit.TZDUnitName
                    unitNode.EnsureChildren()
                    node.Children.Insert(unitNode)

                    'add the control node...
                    Dim controlnode As New GlowNode(1)
                    controlnode.Identifier = "Controls"
                    controlnode.EnsureChildren()
                    Dim statusnode As New GlowNode(2)
                    statusnode.Identifier = "Status"
                    statusnode.EnsureChildren()

                    unitNode.Children.Insert(controlnode)
                    unitNode.Children.Insert(statusnode)

                    ' Control parameters are numbered by enum position plus one, which OnParameter
                    ' undoes with Path(3) - 1 to recover the control type.
                    Dim pnames As Array = [Enum].GetValues(GetType(AxiaControl.ControlType))

                    If path(2) = 1 Then
                        For i As Integer = 0 To pnames.Length - 1
                            Dim tparam As New GlowParameter(i + 1)
                            tparam.Access = 3
                            tparam.Description = pnames(i).ToString
                            tparam.Value = New GlowValue(False)
                            controlnode.Children.Insert(tparam)
                        Next

                        ' The delay time comes after the last enum-numbered parameter, with access
                        ' 2 here versus 3 for the flags, and its value is the unit's DelayTime in
                        ' string form.
                        Dim delayParam As New GlowParameter(pnames.Length + 1)
                        delayParam.Access = 2
                        delayParam.Description = "delaytime"
                        controlnode.Children.Insert(delayParam)
                        delayParam.Value = New GlowValue(unit.DelayTime.ToString)
                    ElseIf path(2) = 2 Then
                        ' Status parameters reuse pnames but from the status enum. All get access
                        ' 1 and start as False, and the status delaytime is also access 1.
                        pnames = [Enum].GetValues(GetType(AxiaStatus.Status))
                        For i As Integer = 0 To pnames.Length - 1
                            Dim tparam As New GlowParameter(i + 1)
                            tparam.Description = pnames(i).ToString
                            tparam.Access = 1
                            tparam.Value = New GlowValue(False)
                            statusnode.Children.Insert(tparam)


                        Next

                        Dim delayParam As New GlowParameter(pnames.Length + 1)
                        delayParam.Access = 1
                        delayParam.Description = "delaytime"
                        statusnode.Children.Insert(delayParam)
                        delayParam.Value = New GlowValue(unit.DelayTime.ToString)
                    End If

                    root.Insert(node)

                    _client.Write(root)

                End If
            End If

        End Sub

        Protected Overrides Sub OnParameter(glow As GlowParameterBase, path() As Integer)

            Try
                ' Only qualified parameters with a four-part path (root, unit playerid, branch,
                ' parameter number) are handled. Any exception, including the cast failing when
                ' the element is not a GlowQualifiedParameter, ends handling with a log line and no
                ' reply to the client.
                If CType(glow, GlowQualifiedParameter).Path.ToList.Count = 4 Then
                    If CType(glow, GlowQualifiedParameter).Path(2) = 1 Then  'get controls
                        ' The new value is read through the parent of the element's first child
                        ' rather than from glow directly.
                        Dim received As GlowValue = CType(glow.ToList(0).Parent, GlowParameterBase).Value
                        Dim root As EmberLib.Glow.GlowRootElementCollection = GlowRootElementCollection.CreateRoot()
                        '0/player/1/controls/value
                        Dim paramPath As Integer() = CType(glow, GlowQualifiedParameter).Path
                        Dim mode As Integer
                        ' The unit is matched on playerid in path position 1, the same number the
                        ' directory gave its node.
                        Dim unit As TZDUnit = delayunits.Find(Function(x) x.playerid = CType(glow, GlowQualifiedParameter).Path(1))
                        Dim value As String
                        If Not unit Is Nothing And Not received Is Nothing Then
                            ' Parameter numbers below 22 are treated as control flags and 22 as
                            ' the delay time; any other number falls through with an empty reply.
                            If paramPath(paramPath.Length - 1) < 22 Then
                                Dim controls As New List(Of AxiaControl)
                                mode = CType(glow, GlowQualifiedParameter).Path(3) - 1
                                controls.Add(New AxiaControl(1) With {.Pin1 = CType(mode, AxiaControl.ControlType)})
                                ' A single control carrying the selected control type goes to the
                                ' unit, with one code string for True and another for False.
                                Helpers.ProcessDelayControl(unit, controls, If(received.Boolean, "76", "72"), 1, True)
                                ' Modes 11 to 20, which are parameter numbers 12 to 21, echo the
                                ' received value and raise StaticControl. Every other control is
                                ' echoed back as False, so the client sees the flag drop again.
                                If mode = 11 Or mode = 12 Or mode = 13 Or mode = 14 Or mode = 15 Or mode = 16 Or mode = 17 Or mode = 18 Or mode = 19 Or mode = 20 Then
                                    Walker.CreateGlowParameter(New Item(Nothing, "", False, Nothing), paramPath, Nothing, 4, root, received)
                                    RaiseEvent StaticControl(path, received)
                                Else

                                    Walker.CreateGlowParameter(New Item(Nothing, "", False, Nothing), paramPath, Nothing, 4, root, New GlowValue(False))
                                End If
                            Else
                                If CType(glow, GlowQualifiedParameter).Path(3) = 22 Then
                                    Dim delay As Object = Nothing
                                    value = received.ToString
                                    ' If the text does not parse as a TimeSpan, the unit's delay
                                    ' is left alone and the reply carries no parameter.
                                    If Not TimeSpan.TryParse(value, delay) Then
                                        delay = Nothing
                                    End If
                                    If Not delay Is Nothing Then
                                        unit.DelayTime = delay
                                        Walker.CreateGlowParameter(New Item(Nothing, "", False, Nothing), paramPath, Nothing, 4, root, New GlowValue(delay.ToString))
                                    End If
                                End If
                            End If


                            ' Raised and written for every control-branch write that found a unit
                            ' and a value, even when the reply root is empty.
                            RaiseEvent RaiseCommand(path)
                            _client.Write(root)
                        End If


                    ElseIf CType(glow, GlowQualifiedParameter).Path(2) = 2 Then  'subcribe/unsubscribe status
                        Dim cmd As Integer = -1
                        ' The command is read from the first child of the element's second child.
                        ' A missing child, or one that is not a GlowCommand, throws and ends up in
                        ' the catch below.
                        cmd = TryCast(glow.ToList(1).ToList(0), GlowCommand).Number
                        Dim statuspath As Integer() = CType(glow, GlowQualifiedParameter).Path
                        If cmd <> -1 And statuspath IsNot Nothing Then
                            If cmd = 31 Then  'unsub
                                ' Subscriptions are keyed by playerid and status enum position,
                                ' which is the parameter number minus one. Unsubscribing something
                                ' not subscribed does nothing.
                                Dim sub_leaf = _client.subscribedlist.Find(Function(x) x.delayunit = path(1) And x.control = path(3) - 1)
                                If Not sub_leaf Is Nothing Then
                                    _client.subscribedlist.Remove(sub_leaf)
                                    logger.Info("Ember+ Subscription -  Client: " & _client.Socket.RemoteEndPoint.ToString & " - DelayUnit: " & delayunits.Find(Function(x) x.playerid = path(1)).TZDUnitName & " - UnSubscribe: " & [Enum].GetName(GetType(AxiaStatus.Status), path(3) - 1))
                                End If

                            ElseIf cmd = 30 Then  'sub
                                ' A second subscribe for the same unit and status is ignored, so
                                ' each pair appears at most once in the client's list.
                                Dim sub_leaf = _client.subscribedlist.Find(Function(x) x.delayunit = path(1) And x.control = path(3) - 1)
                                If sub_leaf Is Nothing Then
                                    logger.Info("Ember+ Subscription -  Client: " & _client.Socket.RemoteEndPoint.ToString & " - DelayUnit: " & delayunits.Find(Function(x) x.playerid = path(1)).TZDUnitName & " - Subscribe: " & [Enum].GetName(GetType(AxiaStatus.Status), path(3) - 1))
                                    _client.subscribedlist.Add(New SubscribedLeaf(path(1), path(3) - 1))
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure is only logged; the client gets no reply for this element.
                logger.Warn("Ember+ parameter not handled: " & ex.Message)
            End Try



        End Sub

        ''' <summary>
        ''' Nodes, matrices, stream entries, functions, invocation results and templates received
        ''' from the client are ignored.
        ''' </summary>
        Protected Overrides Sub OnNode(glow As GlowNodeBase, path() As Integer)

        End Sub

        Protected Overrides Sub OnMatrix(glow As GlowMatrixBase, path() As Integer)

        End Sub

        Protected Overrides Sub OnStreamEntry(glow As GlowStreamEntry)

        End Sub

        Protected Overrides Sub OnFunction(glow As GlowFunctionBase, path() As Integer)

        End Sub

        Protected Overrides Sub OnInvocationResult(glow As GlowInvocationResult)

        End Sub

        Protected Overrides Sub OnTemplate(glow As GlowTemplateBase, path() As Integer)

        End Sub

        ''' <summary>
        ''' The same list instance ReadGlow received, searched by playerid in every handler.
        ''' </summary>
        Public delayunits As List(Of TZDUnit)

        ''' <summary>
        ''' Bit 1 of fields sets the identifier and bit 2 the description, which is only set when
        ''' the name is not empty. When number has a value it is appended to path, so {1,2} with
        ''' number 3 becomes {1,2,3}.
        ''' </summary>
        Private Sub CreateGlowNode(item As Item, path() As Integer, number As Integer?, fields As Integer, parent As GlowElementCollectionBase)
            If number.HasValue Then path = path.Concat({number.Value}).ToArray()
            Dim node As New GlowQualifiedNode(path)
            If (fields And 1) <> 0 Then node.Identifier = item.Identifier
            If (fields And 2) <> 0 AndAlso Not String.IsNullOrEmpty(item.Name) Then node.Description = item.Name
            parent.Insert(node)
        End Sub

        ''' <summary>
        ''' Same field bits as CreateGlowNode, plus bit 4 to include value. OnParameter calls it
        ''' with fields 4 and an empty Item, so replies carry only the path and value.
        ''' </summary>
        Public Shared Sub CreateGlowParameter(item As Item, path() As Integer, number As Integer?, fields As Integer, parent As GlowElementCollectionBase, value As GlowValue)
            Dim paramValue As GlowValue = Nothing
            Dim writable As Boolean = False
            If (fields And 4) <> 0 Then paramValue = value
            If number.HasValue Then path = path.Concat({number.Value}).ToArray()
            Dim tparam As New GlowQualifiedParameter(path)
            If (fields And 1) <> 0 Then tparam.Identifier = item.Identifier
            If (fields And 2) <> 0 AndAlso Not String.IsNullOrEmpty(item.Name) Then tparam.Description = item.Name
            If fields = -1 Then
                If writable Then tparam.Access = 3
            End If
            If paramValue IsNot Nothing Then tparam.Value = paramValue
            parent.Insert(tparam)
        End Sub

        ''' <summary>
        ''' Walks a 1-based path from the root, listing and caching each level's children the first
        ''' time it is visited, and opens every key along the way with the requested write access. A
        ''' number of 0 or above the child count throws.
        ''' </summary>
        Private Function OpenItem(path As Integer(), isWriteable As Boolean, value As Object) As Item
            Dim current As Item = _rootItem
            For Each index As Integer In path
                Dim items As Item() = current.Children
                If (items Is Nothing) Then
                    items = GetSubItems(current)
                    current.Children = items
                End If

                current = items(index - 1)
                current.Open(isWriteable)
            Next

            Return current
        End Function
        ''' <summary>
        ''' Closes keys from the leaf upward and stops at the root, so the current-user hive opened
        ''' as the root is never closed here.
        ''' </summary>
        Private Sub CloseItem(leaf As Item)
            Dim current As Item = leaf
            While (current IsNot _rootItem)
                current.Close()
                current = current.Parent
            End While
        End Sub


        Private _registry As RegistryProvider
        Private _client As EmberClient
        Private _rootItem As Item

        ''' <summary>
        ''' RaiseCommand carries the path given to OnParameter, and StaticControl also carries the
        ''' received value; ReadGlow wires both to the provider.
        ''' </summary>
        Public Event RaiseCommand(path As Integer())
        Public Event StaticControl(path As Integer(), value As GlowValue)

        ''' <summary>
        ''' Excluded from JSON serialization of the walker.
        ''' </summary>
        <JsonIgnore>
        Public logger As ILog

    End Class

End Class
