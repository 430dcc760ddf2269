' Builds a line-ordered list of a project item's namespaces, classes, modules, functions and
' properties from the host's file code model, which callers read through ElementsByLine.
' LoadProjectItem drives the work: it offers to save an unsaved document, rebuilds only when the
' file path differs from the last one loaded, opens the file's window if needed, walks the
' top-level code elements through CollectCodeElement, and closes the window again if it opened it.
' CollectCodeElement recurses into nested members, records each element's lines and passes it to
' AddMember, which keys it by start line.
Imports System.Collections.Generic
Imports EnvDTE
Imports Microsoft.VisualStudio.Shell.Interop
Imports EnvDTE80
Imports System.Collections

Namespace VScodePrint
    Partial Public Class clsProjectItemMembers
        Implements IDisposable
        Private Const CLASS_NAME As String = "clsProjectItemMembers"
        ''' <summary>
        ''' Members keyed by StartPointLine, which holds each element's start line, so the list runs
        ''' in line order. Each key holds one entry, and a repeated line is handled in AddMember.
        ''' </summary>
        Private lvMembers As SortedList
        ''' <summary>
        ''' Set by each LoadProjectItem call and used for status text; AddMember can rely on it
        ''' because it is reached only through LoadProjectItem.
        ''' </summary>
        Private lvWindow As SolutionExplorerWindow
        ''' <summary>
        ''' Full path of the last item whose list was built. A later call for the same path keeps
        ''' the list as it is, and blank means the next load always rebuilds.
        ''' </summary>
        Private lsProjectItemFileName As String
        Private disposedValue As Boolean
        ''' <summary>
        ''' Starts with an empty list and a blank file name, so the first LoadProjectItem always
        ''' builds.
        ''' </summary>
        Sub New()
            lvMembers = New SortedList
            lsProjectItemFileName = ""
        End Sub
        ''' <summary>
        ''' Forces the next LoadProjectItem to rebuild the list even when it names the same file as
        ''' before.
        ''' </summary>
        Public Sub SettProjectItemFileNameToBlank()
            lsProjectItemFileName = ""
        End Sub
        ''' <summary>
        ''' Stores one element under its StartPointLine and shows the running count in the
        ''' explorer's status text.
        ''' </summary>
        Private Sub AddMember(a As App.AddInGlobals.CodeElementInfo)
            Dim lsPrefix As String = ""
            Try
                ' lsPrefix is used only as the message context if adding fails.
                lsPrefix = CStr(a.StartPointLine) & App.StringTable.GetString(21662) & a.ElementText
                ' On a repeated start line the incoming element is not stored; a fresh entry goes
                ' through ResolveMemberLines instead.
                If lvMembers.ContainsKey(a.StartPointLine) Then
                    Dim lt As New App.AddInGlobals.CodeElementInfo
                    lt.StartPointLine = -1
                    ' ResolveMemberLines returns at once for StartPointLine -1, so lt keeps -1 and
                    ' has no name or kind.
                    ResolveMemberLines(lt)
                    lsPrefix = CStr(lt.StartPointLine) & App.StringTable.GetString(21662) & lt.ElementText
                    ' Key -1 is taken after the first such entry, so at most one of them exists,
                    ' and it sorts before every real line.
                    If Not lvMembers.ContainsKey(lt.StartPointLine) Then
                        lvMembers.Add(lt.StartPointLine, lt)
                        ' The status names the incoming element a, although lt is what was stored.
                        lvWindow.SetStatusText(String.Format(App.StringTable.GetString(21667), a.ElementText, lvMembers.Count))
                    End If
                Else
                    lsPrefix = CStr(a.StartPointLine) & App.StringTable.GetString(21662) & a.ElementText
                    ' SortedList.Add throws on a key that is already present; the ContainsKey
                    ' check above prevents that.
                    lvMembers.Add(a.StartPointLine, a)
                    lvWindow.SetStatusText(String.Format(App.StringTable.GetString(21667), a.ElementText, lvMembers.Count))
                End If
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, lsPrefix)
            End Try
        End Sub
        ''' <summary>
        ''' Records e and its nested members when e belongs to a file named like p, setting the line
        ''' fields each kind needs. Kinds other than the five handled are ignored.
        ''' </summary>
        Private Sub CollectCodeElement(e As CodeElement, p As ProjectItem)
            Dim lsPrefix As String = ""
            Try
                App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12478), App.StringTable.GetString(21797), "")
                Dim li As CodeElements = Nothing
                Dim lc As CodeElement
                Dim lm As App.AddInGlobals.CodeElementInfo
                Dim lp As Project
                Dim lsp As ProjectItem = Nothing
                If Not e Is Nothing Then
                    Try
                        lsp = e.ProjectItem
                    Catch ex As Exception
                    End Try
                    ' An element whose ProjectItem cannot be read leaves lsp as Nothing and is
                    ' skipped.
                    If Not p Is Nothing And Not lsp Is Nothing Then
                        ' Names are compared, not paths, so an element from another file with the
                        ' same name also passes.
                        If p.Name = lsp.Name Then
                            Dim lbElementAware As Boolean = True
                            ' For class, namespace and module, reading StartPoint acts as a probe:
                            ' if it throws, the element has no place in the text and is skipped
                            ' with all its members. Other kinds skip the probe.
                            Try
                                Select Case e.Kind
                                    Case vsCMElement.vsCMElementClass, vsCMElement.vsCMElementNamespace, vsCMElement.vsCMElementModule
                                        Dim loStart As TextPoint = e.StartPoint
                                        Dim lo As TextPoint = e.StartPoint
                                End Select
                            Catch ex As Exception
                                lbElementAware = False
                            End Try
                            If lbElementAware Then
                                Select Case e.Kind
                                    Case vsCMElement.vsCMElementNamespace
                                        Dim ln As CodeNamespace = DirectCast(e, CodeNamespace)
                                        lm = New App.AddInGlobals.CodeElementInfo
                                        lm.ElementText = ln.Name
                                        ' StartPointLine carries the start line (the list key) and
                                        ' EndPointLine the end line.
                                        lm.StartPointLine = e.StartPoint.Line
                                        lm.EndPointLine = e.EndPoint.Line
                                        lm.ElementKind = ln.Kind
                                        lm.CodeElement = ln
                                        AddMember(lm)
                                        ' Nested members of these five kinds recurse; other kinds,
                                        ' such as variables, are not listed.
                                        li = ln.Members
                                        For Each lc In li
                                            Select Case lc.Kind
                                                Case vsCMElement.vsCMElementClass, vsCMElement.vsCMElementFunction, vsCMElement.vsCMElementProperty, vsCMElement.vsCMElementNamespace, vsCMElement.vsCMElementModule
                                                    CollectCodeElement(lc, p)
                                            End Select
                                        Next

                                    Case vsCMElement.vsCMElementClass
                                        Dim lcc As CodeClass = DirectCast(e, CodeClass)
                                        lm = New App.AddInGlobals.CodeElementInfo
                                        Dim llLineStartName As Integer = 1
                                        Dim llLineEndName As Integer = -1
                                        lm.ElementText = lcc.Name
                                        Dim lcp As EditPoint = e.StartPoint.CreateEditPoint()
                                        llLineEndName = lcp.Line
                                        llLineStartName = lcp.Line
                                        Try
                                            ' When the header-with-attributes part cannot be read,
                                            ' StartLine keeps the element's start line.
                                            lcp.MoveToPoint(lcc.GetStartPoint(vsCMPart.vsCMPartHeaderWithAttributes))
                                            llLineStartName = lcp.Line
                                        Catch ex As Exception
                                        End Try
                                        lm.StartPointLine = llLineEndName
                                        lm.EndPointLine = e.EndPoint.Line
                                        lm.StartLine = llLineStartName
                                        lm.ElementKind = lcc.Kind
                                        lm.CodeElement = lcc

                                        AddMember(lm)
                                        ' Class members recurse for the class, function, property
                                        ' and namespace kinds; module is not in this list.
                                        li = lcc.Members
                                        For Each lc In li
                                            Select Case lc.Kind
                                                Case vsCMElement.vsCMElementClass, vsCMElement.vsCMElementFunction, vsCMElement.vsCMElementProperty, vsCMElement.vsCMElementNamespace
                                                    CollectCodeElement(lc, p)
                                            End Select
                                        Next

                                    Case vsCMElement.vsCMElementModule
                                        Dim lmod As CodeClass = DirectCast(e, CodeClass)
                                        lm = New App.AddInGlobals.CodeElementInfo
                                        lm.ElementText = lmod.Name
                                        lm.StartPointLine = e.StartPoint.Line
                                        lm.EndPointLine = e.EndPoint.Line
                                        lm.ElementKind = lmod.Kind
                                        lm.CodeElement = lmod
                                        AddMember(lm)
                                        li = lmod.Members
                                        ' All of a module's members go to CollectCodeElement,
                                        ' which ignores the kinds it does not handle.
                                        For Each lc In li
                                            CollectCodeElement(lc, p)
                                        Next
                                    Case vsCMElement.vsCMElementFunction
                                        Dim lfun As CodeFunction = DirectCast(e, CodeFunction)
                                        Dim llLineStartName As Integer = -1
                                        Dim lcp As EditPoint = Nothing
                                        Dim llLineStartDocComment As Integer = -1

                                        Dim llLineEndDocComment As Integer = -1
                                        ' If CreateEditPoint throws, lcp stays Nothing and all
                                        ' three line values stay -1; the MoveToPoint in the next
                                        ' Try then throws and is caught.
                                        Try
                                            lcp = e.StartPoint.CreateEditPoint()
                                            llLineEndDocComment = lcp.Line
                                            llLineStartDocComment = lcp.Line
                                            ' If this part cannot be read, the catch resets
                                            ' StartLine to -1, while the start point line already
                                            ' read is kept.
                                            Dim tp As TextPoint = lfun.GetStartPoint(vsCMPart.vsCMPartHeaderWithAttributes)
                                            lcp.MoveToPoint(tp)
                                            llLineStartDocComment = lcp.Line
                                            llLineStartName = lcp.Line
                                        Catch ex As Exception
                                            llLineStartDocComment = -1
                                        End Try
                                        Try
                                            ' When the function has a body, the body's first line
                                            ' replaces the header line; without a body,
                                            ' llLineStartName keeps the header line.
                                            lcp.MoveToPoint(lfun.GetStartPoint(vsCMPart.vsCMPartBody))
                                            llLineStartName = lcp.Line
                                        Catch ex As Exception
                                        End Try

                                        lm = New App.AddInGlobals.CodeElementInfo
                                        lm.ElementText = lfun.Name
                                        lm.EndLine = llLineStartName
                                        lm.StartPointLine = llLineEndDocComment
                                        lm.EndPointLine = e.EndPoint.Line
                                        lm.StartLine = llLineStartDocComment
                                        lm.ElementKind = lfun.Kind
                                        lm.CodeElement = lfun
                                        AddMember(lm)

                                    Case vsCMElement.vsCMElementProperty
                                        Dim llLineStartName As Integer = -1
                                        Dim lcp As EditPoint = Nothing
                                        Dim lcpEnd As EditPoint = Nothing
                                        Dim lprop As CodeProperty = DirectCast(e, CodeProperty)

                                        ' A property stores only its start and end lines;
                                        ' StartLine and EndLine are -1 because llLineStartName is
                                        ' never changed.
                                        lcp = e.StartPoint.CreateEditPoint()
                                        lcpEnd = e.EndPoint.CreateEditPoint()
                                        lm = New App.AddInGlobals.CodeElementInfo
                                        lm.ElementText = lprop.Name
                                        lm.StartLine = -1
                                        lm.StartPointLine = lcp.Line
                                        lm.EndPointLine = lcpEnd.Line
                                        lm.EndLine = llLineStartName
                                        lm.ElementKind = lprop.Kind

                                        ' An exception in this project lookup goes to the outer
                                        ' handler before AddMember, and the property is then not
                                        ' listed.
                                        lp = App.AddInGlobals.GetContainingProject(lprop.ProjectItem)
                                        If App.AddInGlobals.HasProperty(lp, App.StringTable.GetString(21840)) Then
                                            Dim lrs As String = lp.Properties.Item(App.StringTable.GetString(21840)).Value.ToString
                                        End If

                                        lm.CodeElement = lprop
                                        AddMember(lm)

                                End Select
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, lsPrefix)
            End Try
        End Sub
        Private Function NoLineNumber() As Integer
            Return -1
        End Function
        ''' <summary>
        ''' Searches the active item's text for a line holding both the element name and its kind
        ''' name between separators. Hits set StartPointLine, and EndPointLine is set to the first
        ''' later line starting with the closing text plus kind name. ByRef passes the results back.
        ''' </summary>
        Private Sub ResolveMemberLines(ByRef a As App.AddInGlobals.CodeElementInfo)
            App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12478), App.StringTable.GetString(21867), "")
            Dim lsLine As String = ""
            Dim llLineNumCtr As Integer

            Dim lcpName As EditPoint
            ' An entry whose StartPointLine is -1 is left as it is; AddMember passes exactly such
            ' an entry.
            If a.StartPointLine = -1 Then

                Exit Sub
            End If
            Try

                ' The search runs over the active project item, not over an item passed in.
                If App.AddInGlobals.HasCodeModel(App.AddInGlobals.ActiveProjectItem) Then
                    Dim lsk As CodeElements = App.AddInGlobals.ActiveProjectItem.FileCodeModel.CodeElements
                    If Not lsk Is Nothing Then
                        If lsk.Count > 0 Then
                            Try
                                For Each laCodeEle As CodeElement In lsk
                                    lcpName = laCodeEle.StartPoint.CreateEditPoint
                                    For llLineNumCtr = 1 To laCodeEle.EndPoint.Line
                                        Dim lsKindName As String = App.AddInGlobals.StripText(System.Enum.GetName(GetType(vsCMElement), a.ElementKind), App.StringTable.GetString(21918))
                                        lsLine = App.AddInGlobals.GetLineText(lcpName, llLineNumCtr, -1)

                                        If FindText(lsLine, a.ElementText) > 0 And FindText(lsLine, App.StringTable.GetString(2847) & lsKindName & App.StringTable.GetString(2847)) > 0 Then
                                            a.StartPointLine = llLineNumCtr
                                            lcpName.MoveToLineAndOffset(llLineNumCtr, 1)

                                            For llEndLine As Integer = llLineNumCtr To laCodeEle.EndPoint.Line
                                                ' GetLines with an end one past the start returns
                                                ' only line llEndLine.
                                                Dim lslt As String = lcpName.GetLines(llEndLine, llEndLine + 1)
                                                lslt = lslt.Trim
                                                ' The first such line at or after the hit sets
                                                ' EndPointLine; when none is found, EndPointLine
                                                ' keeps its value.
                                                If lslt.StartsWith(App.StringTable.GetString(21941) & lsKindName) Then

                                                    a.EndPointLine = llEndLine
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Next
                                Next
                            Catch ex As Exception
                                ' A failure in the scan shows a message and ends the whole search;
                                ' failures before the scan are swallowed.
                                Dim vd As MsgBoxResult = App.AddInGlobals.ShowMessage(ex.Message, MsgBoxStyle.MsgBoxSetForeground)
                            End Try
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Returns False when the item is Nothing, has no document, cannot be found in the solution
        ''' by its full path, or an error occurs. Otherwise it returns True, also when the list is
        ''' kept from the previous call.
        ''' </summary>
        Friend Function LoadProjectItem(a As ProjectItem, explorer As SolutionExplorerWindow) As Boolean
            Dim lpi As ProjectItem = Nothing
            Dim lWin As EnvDTE.Window = Nothing
            Dim lsPrefix As String = ""
            lvWindow = explorer
            Try
                App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12478), App.StringTable.GetString(21950), "")
                Dim lbAlreadyOpen As Boolean = False
                lpi = a
                If lpi Is Nothing Then Return False
                If lpi.Document Is Nothing Then Return False
                Dim FullPathandFileName As String = App.AddInGlobals.GetFullPath(lpi)


                ' Answering Yes keeps trying to save: each failed save asks again, and No to that
                ' question stops. The load goes on even if the document stays unsaved.
                If Not lpi.Document.Saved Then
                    Dim lAnswer As MsgBoxResult = App.AddInGlobals.ShowMessage(String.Format(App.StringTable.GetString(21995), FullPathandFileName), MsgBoxStyle.YesNo)
                    If lAnswer = MsgBoxResult.Yes Then
                        While Not lpi.Document.Saved And lAnswer <> MsgBoxResult.No
                            Try
                                lpi.Save()
                            Catch
                                lAnswer = App.AddInGlobals.ShowMessage(String.Format(App.StringTable.GetString(22147), FullPathandFileName), MsgBoxStyle.YesNo Or MsgBoxStyle.SystemModal)
                            End Try
                        End While
                    End If
                End If
                ' The same path as the last load returns True with the list unchanged.
                If lsProjectItemFileName <> App.AddInGlobals.GetFullPath(lpi) Then
                    lvMembers.Clear()
                    ' The item found by full path is used from here on, so lpi may become another
                    ' object for the same file.
                    Dim lpiFound As ProjectItem = App.AddInGlobals.HostDte.Solution.FindProjectItem(FullPathandFileName)
                    lvWindow.SetStatusText(App.StringTable.GetString(22226))
                    If Not Object.ReferenceEquals(lpi, lpiFound) Then
                        lpi = lpiFound
                    End If
                    ' The list is already cleared and lsProjectItemFileName still holds the
                    ' earlier path, so the same path is tried again on the next call.
                    If lpiFound Is Nothing Then
                        Dim lsMessage As String = String.Format(App.StringTable.GetString(22307), App.AddInGlobals.ActiveProject, FullPathandFileName)
                        App.AddInGlobals.Logger.WriteMessage(lsMessage)
                        Return False
                    End If
                    ' lbAlreadyOpen records whether the window was open before, which decides the
                    ' close at the end.
                    lWin = App.AddInGlobals.OpenProjectItemWindow(lpi, lbAlreadyOpen)
                    If App.AddInGlobals.HasCodeModel(lpi) Then


                        Try
                            Dim li As CodeElements = lpi.FileCodeModel.CodeElements
                            If Not li Is Nothing Then
                                If li.Count > 0 Then
                                    Try

                                        For Each laCodeEle As EnvDTE.CodeElement In li
                                            Select Case laCodeEle.Kind
                                                ' Only these top-level kinds are collected; Imports
                                                ' statements, for example, are passed over.
                                                Case vsCMElement.vsCMElementClass, vsCMElement.vsCMElementFunction, vsCMElement.vsCMElementProperty, vsCMElement.vsCMElementNamespace, vsCMElement.vsCMElementModule
                                                    CollectCodeElement(laCodeEle, lpi)
                                            End Select
                                        Next
                                        lvWindow.SetStatusText(String.Format(App.StringTable.GetString(22453), lvMembers.Count))
                                    Catch ex As Exception
                                        App.AddInGlobals.ShowMessage(ex, lsPrefix)
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                        ' The path is recorded whenever the code model was present, even if the
                        ' walk above failed part way. A file without a code model is read again on
                        ' each call.
                        lsProjectItemFileName = App.AddInGlobals.GetFullPath(lpi)
                        lvWindow.SetStatusText("")
                    End If

                    ' A window opened here is closed without saving; a window the user already had
                    ' open stays.
                    If Not lbAlreadyOpen Then
                        If Not lWin Is Nothing Then lWin.Close(vsSaveChanges.vsSaveChangesNo)
                    End If
                End If

                Return True
            Catch ex As Exception

                App.AddInGlobals.ShowMessage(ex, lsPrefix)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns the live list, keyed by start line with CodeElementInfo values, so a later load
        ''' of another file clears what the caller holds.
        ''' </summary>
        Friend ReadOnly Property ElementsByLine As SortedList
            Get
                Return lvMembers
            End Get

        End Property
#Region "IDisposable Support"

        ''' <summary>
        ''' The list is cleared and dropped only when disposing is True, but disposedValue is set
        ''' either way, so any later call does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    lvMembers.Clear()
                    ' From here on ElementsByLine returns Nothing.
                    lvMembers = Nothing

                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region
    End Class
End Namespace
