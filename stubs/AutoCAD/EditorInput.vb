' Stand-in for the CAD host's managed API (Autodesk.AutoCAD.EditorInput): the editor's prompts read one line
' each from Editor.Input (standard input unless a test sets a reader). Empty line = Enter, ^C or end of input
' = Esc, a point is x,y or x,y,z, an object is its handle written #2A, a selection is handles or ALL.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        Keyword = -5005
        None = 5000
        OK = 5100
    End Enum

    Public Enum DxfCode
        Start = 0
        BlockName = 2
        LayerName = 8
    End Enum

#Region "Keywords and options"

    Public Class Keyword
        Friend Sub New(ByVal name As String)
            GlobalName = name
        End Sub
        Public ReadOnly Property GlobalName As String
    End Class

    Public Class KeywordCollection
        Inherits System.Collections.ObjectModel.Collection(Of Keyword)
        Public Overloads Sub Add(ByVal globalName As String)
            Add(New Keyword(globalName))
        End Sub
        Public Property [Default] As String = ""

        ''' <summary>The keyword named by the input: whole, ignoring case, else by its capitals.</summary>
        Friend Function Match(ByVal input As String) As String
            For Each k As Keyword In Me
                If String.Equals(k.GlobalName, input, StringComparison.OrdinalIgnoreCase) Then Return k.GlobalName
            Next
            For Each k As Keyword In Me
                Dim caps As String = New String(k.GlobalName.Where(Function(c) c >= "A"c AndAlso c <= "Z"c).ToArray)
                If caps.Length > 0 AndAlso String.Equals(caps, input, StringComparison.OrdinalIgnoreCase) Then Return k.GlobalName
            Next
            Return Nothing
        End Function
    End Class

    Public MustInherit Class PromptOptions
        Protected Sub New(ByVal message As String)
            Me.Message = message
        End Sub
        Public Property Message As String
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Property AppendKeywordsToMessage As Boolean = True
        Public Property AllowNone As Boolean

        Friend Function FullMessage() As String
            Dim m As String = Message.TrimEnd(" "c, ":"c)
            If AppendKeywordsToMessage AndAlso Keywords.Count > 0 Then m &= " [" & String.Join("/", Keywords.Select(Function(k) k.GlobalName)) & "]"
            If Keywords.Default.Length > 0 Then m &= " <" & Keywords.Default & ">"
            Return m & ": "
        End Function
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Friend ReadOnly pAllowed As New List(Of KeyValuePair(Of Type, Boolean))
        Friend pReject As String = "Invalid object."
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>
        ''' The stub stores this flag, but GetEntity never checks it, so an object on a locked layer
        ''' can be picked here, unlike the host, which rejects such objects unless the flag is true.
        ''' </summary>
        Public Property AllowObjectOnLockedLayer As Boolean
        Public Sub SetRejectMessage(ByVal message As String)
            pReject = message
        End Sub
        Public Sub AddAllowedClass(ByVal type As Type, ByVal exactMatch As Boolean)
            pAllowed.Add(New KeyValuePair(Of Type, Boolean)(type, exactMatch))
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptOptions
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Property AllowNegative As Boolean = True
        Public Property AllowZero As Boolean = True
        Public Property DefaultValue As Double
        Public Property UseDefaultValue As Boolean
    End Class

    Public Class PromptDistanceOptions
        Inherits PromptDoubleOptions
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptIntegerOptions
        Inherits PromptOptions
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Property AllowNegative As Boolean = True
        Public Property AllowZero As Boolean = True
        Public Property DefaultValue As Integer
        Public Property UseDefaultValue As Boolean
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>globalKeywords: the keywords separated by spaces.</summary>
        Public Sub New(ByVal messageAndKeywords As String, ByVal globalKeywords As String)
            MyBase.New(messageAndKeywords)
            For Each k As String In globalKeywords.Split(" "c)
                If k.Length > 0 Then Keywords.Add(k)
            Next
        End Sub
        Public Property AllowArbitraryInput As Boolean
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Property AllowSpaces As Boolean
        Public Property DefaultValue As String = ""
        Public Property UseDefaultValue As Boolean
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = "Select objects"
    End Class

#End Region

#Region "Results and selections"

    Public Class PromptResult
        Friend Sub New(ByVal status As PromptStatus, Optional ByVal text As String = "")
            Me.Status = status
            StringResult = text
        End Sub
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Friend Sub New(ByVal status As PromptStatus, Optional ByVal text As String = "", Optional ByVal id As ObjectId = Nothing)
            MyBase.New(status, text)
            ObjectId = id
        End Sub
        Public ReadOnly Property ObjectId As ObjectId
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Friend Sub New(ByVal status As PromptStatus, Optional ByVal text As String = "", Optional ByVal value As Point3d = Nothing)
            MyBase.New(status, text)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Point3d
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Friend Sub New(ByVal status As PromptStatus, Optional ByVal text As String = "", Optional ByVal value As Double = 0)
            MyBase.New(status, text)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Double
    End Class

    Public Class PromptIntegerResult
        Inherits PromptResult
        Friend Sub New(ByVal status As PromptStatus, Optional ByVal text As String = "", Optional ByVal value As Integer = 0)
            MyBase.New(status, text)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Integer
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Friend Sub New(ByVal status As PromptStatus, ByVal value As SelectionSet)
            MyBase.New(status)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As SelectionSet
    End Class

    Public Class SelectedObject
        Friend Sub New(ByVal id As ObjectId)
            ObjectId = id
        End Sub
        Public ReadOnly Property ObjectId As ObjectId
    End Class

    Public Class SelectionSet
        Inherits System.Collections.ObjectModel.Collection(Of SelectedObject)
        Implements IDisposable
        Public Shared Function FromObjectIds(ByVal ids As ObjectId()) As SelectionSet
            Dim s As New SelectionSet
            For Each i As ObjectId In ids
                s.Add(New SelectedObject(i))
            Next
            Return s
        End Function
        Public Function GetObjectIds() As ObjectId()
            Return Me.Select(Function(o) o.ObjectId).ToArray
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure TypedValue
        Public Sub New(ByVal typeCode As Integer, ByVal value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
        Public ReadOnly Property TypeCode As Integer
        Public ReadOnly Property Value As Object
    End Structure

    ''' <summary>Every value must match: type (0), block name (2) or layer (8); names separated by "," with * and ?.</summary>
    Public Class SelectionFilter
        Private ReadOnly pValues As TypedValue()
        Public Sub New(ByVal value As TypedValue())
            pValues = value
        End Sub

        Friend Function Accepts(ByVal ent As Entity) As Boolean
            For Each tv As TypedValue In pValues
                Dim text As String = ""
                ' For any other type code the text stays empty, so its pattern is tested against
                ' an empty string, while the host tests the property that the code names.
                Select Case tv.TypeCode
                    Case DxfCode.Start : text = ent.DxfName
                    Case DxfCode.BlockName : text = If(TypeOf ent Is BlockReference, DirectCast(ent, BlockReference).Name, "")
                    Case DxfCode.LayerName : text = ent.Layer
                End Select
                If Not WildcardMatch(text, CStr(tv.Value)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Only * and ? act as wildcards here, and other characters match literally, while the
        ''' host's filter patterns give wildcard meaning to further characters such as # and @.
        ''' </summary>
        Friend Shared Function WildcardMatch(ByVal text As String, ByVal patterns As String) As Boolean
            For Each p As String In patterns.Split(","c)
                Dim rx As String = "^" & System.Text.RegularExpressions.Regex.Escape(p.Trim).Replace("\*", ".*").Replace("\?", ".") & "$"
                If System.Text.RegularExpressions.Regex.IsMatch(text, rx, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return True
            Next
            Return False
        End Function
    End Class

#End Region

    Public Class Editor

        Private ReadOnly pDocument As Document

        ''' <summary>Where every prompt reads its answer; standard input unless set.</summary>
        Public Shared Property Input As IO.TextReader = Console.In

        Friend Sub New(ByVal doc As Document)
            pDocument = doc
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return pDocument
            End Get
        End Property

        Public Sub WriteMessage(ByVal message As String, ByVal ParamArray parameter As Object())
            Console.Write(If(parameter.Length > 0, String.Format(message, parameter), message))
        End Sub

        Public Sub PostCommandPrompt()
            Console.Write(vbLf & "Command: ")
        End Sub

        ''' <summary>
        ''' The body is empty in this stub, while the host redraws the screen.
        ''' </summary>
        Public Sub UpdateScreen()
        End Sub

        ''' <summary>One answer from the input; Nothing for Esc.</summary>
        Friend Shared Function ReadAnswer(ByVal prompt As String) As String
            Console.Write(vbLf & prompt)
            Dim s As String = Input.ReadLine()
            If Input IsNot Console.In OrElse Console.IsInputRedirected Then Console.WriteLine(If(s, "*Cancel*"))
            If s Is Nothing OrElse s.Trim = "^C" Then Return Nothing
            Return s.Trim
        End Function

        Friend Shared Function ParsePoint(ByVal s As String, ByRef pt As Point3d) As Boolean
            Dim parts As String() = s.Split(","c)
            Dim v(2) As Double
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            For i As Integer = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v(i)) Then Return False
            Next
            pt = New Point3d(v(0), v(1), v(2))
            Return True
        End Function

        Private Function FindEntity(ByVal s As String) As ObjectId
            If Not s.StartsWith("#") Then Return ObjectId.Null
            Dim h As Long
            If Not Long.TryParse(s.Substring(1), Globalization.NumberStyles.HexNumber, Nothing, h) Then Return ObjectId.Null
            Dim id As ObjectId = pDocument.Database.FindHandle(h)
            If id.IsNull OrElse id.IsErased OrElse Not TypeOf id.Obj Is Entity Then Return ObjectId.Null
            Return id
        End Function

        Public Function GetEntity(ByVal message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function

        Public Function GetEntity(ByVal options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim s As String = ReadAnswer(options.FullMessage)
                If s Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel)
                If s.Length = 0 Then
                    If options.Keywords.Default.Length > 0 Then Return New PromptEntityResult(PromptStatus.Keyword, options.Keywords.Default)
                    If options.AllowNone Then Return New PromptEntityResult(PromptStatus.None)
                    Continue Do
                End If
                Dim kw As String = options.Keywords.Match(s)
                If kw IsNot Nothing Then Return New PromptEntityResult(PromptStatus.Keyword, kw)
                Dim id As ObjectId = FindEntity(s)
                If id.IsNull Then
                    WriteMessage(vbLf & "*Invalid selection*")
                    Continue Do
                End If
                Dim t As Type = id.Obj.GetType
                If options.pAllowed.Count > 0 AndAlso Not options.pAllowed.Exists(Function(a) t Is a.Key OrElse (Not a.Value AndAlso a.Key.IsAssignableFrom(t))) Then
                    WriteMessage(options.pReject)
                    Continue Do
                End If
                Return New PromptEntityResult(PromptStatus.OK, "", id)
            Loop
        End Function

        Public Function GetPoint(ByVal options As PromptPointOptions) As PromptPointResult
            Do
                Dim s As String = ReadAnswer(options.FullMessage)
                If s Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel)
                If s.Length = 0 Then
                    If options.Keywords.Default.Length > 0 Then Return New PromptPointResult(PromptStatus.Keyword, options.Keywords.Default)
                    If options.AllowNone Then Return New PromptPointResult(PromptStatus.None)
                    Continue Do
                End If
                Dim kw As String = options.Keywords.Match(s)
                If kw IsNot Nothing Then Return New PromptPointResult(PromptStatus.Keyword, kw)
                Dim pt As Point3d
                If ParsePoint(s, pt) Then Return New PromptPointResult(PromptStatus.OK, "", pt)
                WriteMessage(vbLf & "Invalid point.")
            Loop
        End Function

        ''' <summary>Numbers for GetDouble, GetDistance and GetInteger, with their rules.</summary>
        Private Function GetNumber(ByVal options As PromptOptions, ByVal allowNegative As Boolean, ByVal allowZero As Boolean,
                                   ByVal useDefault As Boolean, ByVal defaultValue As Double, ByVal integral As Boolean,
                                   ByRef value As Double) As PromptResult
            Do
                Dim s As String = ReadAnswer(options.FullMessage.Insert(options.FullMessage.Length - 2, If(useDefault, " <" & defaultValue.ToString(Globalization.CultureInfo.InvariantCulture) & ">", "")))
                If s Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
                If s.Length = 0 Then
                    If useDefault Then
                        value = defaultValue
                        Return New PromptResult(PromptStatus.OK)
                    End If
                    If options.AllowNone Then Return New PromptResult(PromptStatus.None)
                    Continue Do
                End If
                Dim d As Double
                Dim ok As Boolean
                If integral Then
                    Dim i As Integer
                    ok = Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, i)
                    d = i
                Else
                    ok = Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
                End If
                If Not ok Then
                    Dim kw As String = options.Keywords.Match(s)
                    If kw IsNot Nothing Then Return New PromptResult(PromptStatus.Keyword, kw)
                    WriteMessage(vbLf & If(integral, "Requires an integer value.", "Requires numeric value."))
                ElseIf d < 0 AndAlso Not allowNegative Then
                    WriteMessage(vbLf & "Value must be positive.")
                ElseIf d = 0 AndAlso Not allowZero Then
                    WriteMessage(vbLf & "Value must be nonzero.")
                Else
                    value = d
                    Return New PromptResult(PromptStatus.OK, s)
                End If
            Loop
        End Function

        Public Function GetDouble(ByVal options As PromptDoubleOptions) As PromptDoubleResult
            Dim v As Double
            Dim r As PromptResult = GetNumber(options, options.AllowNegative, options.AllowZero, options.UseDefaultValue, options.DefaultValue, False, v)
            Return New PromptDoubleResult(r.Status, r.StringResult, v)
        End Function

        ''' <summary>
        ''' The stub takes only a typed number, while the host also lets the user pick two points
        ''' and returns the distance between them.
        ''' </summary>
        Public Function GetDistance(ByVal options As PromptDistanceOptions) As PromptDoubleResult
            Return GetDouble(options)
        End Function

        Public Function GetInteger(ByVal options As PromptIntegerOptions) As PromptIntegerResult
            Dim v As Double
            Dim r As PromptResult = GetNumber(options, options.AllowNegative, options.AllowZero, options.UseDefaultValue, options.DefaultValue, True, v)
            Return New PromptIntegerResult(r.Status, r.StringResult, CInt(v))
        End Function

        Public Function GetKeywords(ByVal options As PromptKeywordOptions) As PromptResult
            Do
                Dim s As String = ReadAnswer(options.FullMessage)
                If s Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
                If s.Length = 0 Then
                    If options.Keywords.Default.Length > 0 Then Return New PromptResult(PromptStatus.OK, options.Keywords.Default)
                    If options.AllowNone Then Return New PromptResult(PromptStatus.None)
                    Continue Do
                End If
                Dim kw As String = options.Keywords.Match(s)
                If kw IsNot Nothing Then Return New PromptResult(PromptStatus.OK, kw)
                If options.AllowArbitraryInput Then Return New PromptResult(PromptStatus.OK, s)
                WriteMessage(vbLf & "Invalid option keyword.")
            Loop
        End Function

        Public Function GetString(ByVal options As PromptStringOptions) As PromptResult
            Dim s As String = ReadAnswer(options.Message & If(options.UseDefaultValue, " <" & options.DefaultValue & ">", "") & " ")
            If s Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
            If s.Length = 0 AndAlso options.UseDefaultValue Then s = options.DefaultValue
            If Not options.AllowSpaces AndAlso s.Contains(" ") Then s = s.Substring(0, s.IndexOf(" "))
            Return New PromptResult(PromptStatus.OK, s)
        End Function

        Private Function SpaceEntities(ByVal filter As SelectionFilter) As List(Of ObjectId)
            Dim ids As New List(Of ObjectId)
            For Each id As ObjectId In DirectCast(pDocument.Database.CurrentSpaceId.Obj, BlockTableRecord)
                If filter Is Nothing OrElse filter.Accepts(DirectCast(id.Obj, Entity)) Then ids.Add(id)
            Next
            Return ids
        End Function

        Private Shared Function Result(ByVal ids As IEnumerable(Of ObjectId)) As PromptSelectionResult
            If Not ids.Any Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ids.ToArray))
        End Function

        Public Function GetSelection(ByVal options As PromptSelectionOptions, ByVal filter As SelectionFilter) As PromptSelectionResult
            Dim s As String = ReadAnswer(options.MessageForAdding.TrimEnd(" "c, ":"c) & ": ")
            If s Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim ids As New List(Of ObjectId)
            For Each w As String In s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If w.ToUpper = "ALL" Then
                    ids.AddRange(SpaceEntities(filter))
                Else
                    Dim id As ObjectId = FindEntity(w)
                    If Not id.IsNull AndAlso (filter Is Nothing OrElse filter.Accepts(DirectCast(id.Obj, Entity))) AndAlso Not ids.Contains(id) Then ids.Add(id)
                End If
            Next
            WriteMessage(vbLf & ids.Count & " found")
            Return Result(ids)
        End Function

        Public Function SelectAll(ByVal filter As SelectionFilter) As PromptSelectionResult
            Return Result(SpaceEntities(filter))
        End Function

        Public Function SelectLast() As PromptSelectionResult
            Dim ids As List(Of ObjectId) = SpaceEntities(Nothing)
            Return Result(ids.Skip(Math.Max(0, ids.Count - 1)))
        End Function

        ''' <summary>The host's own commands _-INSERT and _COPY; "\" pauses for the user's answer.</summary>
        Public Sub Command(ByVal ParamArray parameter As Object())
            ' Only -INSERT and COPY are handled, and every other command throws, while the host
            ' runs any of its commands; for -INSERT, parameter(2) is not passed on.
            Select Case CStr(parameter(0)).ToUpper.TrimStart("_"c, "."c)
                Case "-INSERT"
                    HostCommands.Insert(pDocument, CStr(parameter(1)), CDbl(parameter(3)), CDbl(parameter(4)))
                Case "COPY"
                    HostCommands.Copy(pDocument, DirectCast(parameter(1), SelectionSet))
                Case Else
                    Throw New Runtime.Exception("eInvalidInput")
            End Select
        End Sub

    End Class

End Namespace
