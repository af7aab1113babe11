' A plain stand-in for AutoCAD Civil 3D, not rebuilt here: the API members that src/Commands.vb calls,
' and the host's part: Civil3DStandIn.exe <drawing.xml> <plug-in dll> opens the drawing, loads the plug-in
' and runs the commands typed on standard input.
Module Host

    Sub Main(args As String())
        ' The plug-in runs in an AppDomain of its own, which has no entry assembly, as inside the CAD
        ' program; My.Application.Info then names the plug-in and not this host.
        Dim domain As AppDomain = AppDomain.CreateDomain("Drawing")
        domain.SetData("args", args)
        domain.DoCallBack(AddressOf Run)
    End Sub

    Private Sub Run()
        Dim args As String() = AppDomain.CurrentDomain.GetData("args")
        HostApplicationServices.WorkingDatabase = New Database(args(0))
        Dim types As Type() = Assembly.LoadFrom(args(1)).GetTypes
        Dim apps = types.Where(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t)).Select(Function(t) CType(Activator.CreateInstance(t), IExtensionApplication)).ToList
        apps.ForEach(Sub(a) a.Initialize())
        Dim commands = types.SelectMany(Function(t) t.GetMethods).Where(Function(m) m.IsDefined(GetType(CommandMethodAttribute))).ToList
        Do
            Console.Write(vbLf & "Command: ")
            Dim name As String = Console.ReadLine
            If name Is Nothing Then Exit Do
            Dim command As MethodInfo = commands.FirstOrDefault(Function(m) String.Equals(m.GetCustomAttribute(Of CommandMethodAttribute).GlobalName, name.Trim, StringComparison.OrdinalIgnoreCase))
            ' A new instance of the declaring class is made for every call, so instance fields are
            ' not kept between commands; AutoCAD keeps one instance per document.
            If command IsNot Nothing Then command.Invoke(Activator.CreateInstance(command.DeclaringType), Nothing)
        Loop
        apps.ForEach(Sub(a) a.Terminate())
        Console.WriteLine()
    End Sub

End Module

Namespace Autodesk.AutoCAD.Runtime

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As New Document
    End Class

    Public Class Document
        Public ReadOnly Property Editor As New Editor
    End Class

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

    ' The drawing's objects by handle, read from the drawing's XML file.
    Public Class Database
        Implements IDisposable

        Friend ReadOnly Objects As New Dictionary(Of String, DBObject)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property TransactionManager As New TransactionManager With {.Db = Me}

        Friend Sub New(file As String)
            For Each element As XElement In XDocument.Load(file).Root.Descendants.Where(Function(e) e.@Handle IsNot Nothing)
                Dim obj As DBObject
                Select Case element.Name.LocalName
                    Case "LabelStyle"
                        obj = New LabelStyle With {.Name = element.@Name}
                    Case "Alignment"
                        obj = New Alignment(element)
                    Case "AlignmentStationLabelGroup"
                        obj = New AlignmentStationLabelGroup With {.LabelType = element.@LabelType, .StyleId = New ObjectId(element.@Style),
                            .RangeStart = Val(element.@RangeStart), .RangeEnd = Val(element.@RangeEnd)}
                    Case Else
                        obj = New DBObject
                End Select
                Objects(element.@Handle) = obj
            Next
        End Sub

        ' Disposing the database closes the drawing: its objects are gone.
        Public Sub Dispose() Implements IDisposable.Dispose
            Objects.Clear()
        End Sub
    End Class

    Public Class TransactionManager
        Friend Db As Database

        Public Function StartTransaction() As Transaction
            Return New Transaction With {.Db = Db}
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Friend Db As Database

        ''' <summary>
        ''' The open mode is ignored, and a handle that is not in the drawing throws
        ''' KeyNotFoundException from the dictionary rather than an AutoCAD error.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return Db.Objects(id.Handle)
        End Function

        ''' <summary>
        ''' This is empty in the stub, so nothing is rolled back; in AutoCAD, disposing a
        ''' transaction that was not committed aborts it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Handle As String

        Friend Sub New(handle As String)
            Me.Handle = handle
        End Sub
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Enum OpenMode
        ForRead
    End Enum

    Public Class DBObject
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Class Editor

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ' Reads the picked object's handle from standard input.
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Console.Write(options.Message)
                Dim handle As String = Console.ReadLine
                If handle Is Nothing Then Return New PromptEntityResult With {.Status = PromptStatus.Cancel}
                handle = handle.Trim
                If handle = "" AndAlso options.AllowNone Then Return New PromptEntityResult With {.Status = PromptStatus.None}
                Dim obj As DBObject = Nothing
                If Not HostApplicationServices.WorkingDatabase.Objects.TryGetValue(handle, obj) Then Continue Do
                If options.Allows(obj.GetType) Then Return New PromptEntityResult With {.Status = PromptStatus.OK, .ObjectId = New ObjectId(handle)}
                Console.Write(options.RejectMessage)
            Loop
        End Function

    End Class

    Public Class PromptEntityOptions
        Friend ReadOnly Message As String
        Friend RejectMessage As String
        Private ReadOnly allowed As New Dictionary(Of Type, Boolean)

        Public Property AllowNone As Boolean
        ''' <summary>
        ''' This has no effect in the stub, whose drawing has no layers.
        ''' </summary>
        Public Property AllowObjectOnLockedLayer As Boolean

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub

        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            ' AutoCAD throws when this is called before SetRejectMessage; the stub accepts the
            ' calls in any order.
            allowed(type) = exactMatch
        End Sub

        Friend Function Allows(type As Type) As Boolean
            Return allowed.Count = 0 OrElse allowed.Any(Function(a) If(a.Value, a.Key Is type, a.Key.IsAssignableFrom(type)))
        End Function
    End Class

    Public Class PromptEntityResult
        Public Property Status As PromptStatus
        Public Property ObjectId As ObjectId
    End Class

    Public Enum PromptStatus
        OK
        None
        Cancel
    End Enum

End Namespace

Namespace Autodesk.Civil.DatabaseServices

    Public Class Alignment
        Inherits DBObject

        Private ReadOnly labelGroupIds As New ObjectIdCollection
        Private ReadOnly equations As New List(Of Tuple(Of Double, Double))

        ' Label groups are the alignment's child elements with a handle; station equations are its
        ' StationEquation elements, in order of their raw station back.
        Friend Sub New(element As XElement)
            labelGroupIds.AddRange(element.Elements.Where(Function(e) e.@Handle IsNot Nothing).Select(Function(e) New ObjectId(e.@Handle)))
            equations.AddRange(element.<StationEquation>.Select(Function(e) Tuple.Create(Val(e.@RawStationBack), Val(e.@StationAhead))).OrderBy(Function(t) t.Item1))
        End Sub

        Public Function GetLabelGroupIds() As ObjectIdCollection
            Return labelGroupIds
        End Function

        ' Station = station ahead + raw station - raw station back of the last equation at or before
        ' the raw station, written as 12+34.56.
        Public Function GetStationStringWithEquations(rawStation As Double) As String
            Dim equation = equations.LastOrDefault(Function(e) e.Item1 <= rawStation)
            Dim station As Double = Math.Round(If(equation Is Nothing, rawStation, equation.Item2 + rawStation - equation.Item1), 2)
            Dim hundreds As Double = Math.Floor(station / 100)
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}+{1:00.00}", hundreds, station - hundreds * 100)
        End Function
    End Class

    Public Class AlignmentStationLabelGroup
        Inherits DBObject

        Public Property LabelType As String
        Public Property StyleId As ObjectId
        Public Property RangeStart As Double
        Public Property RangeEnd As Double
    End Class

End Namespace

Namespace Autodesk.Civil.DatabaseServices.Styles

    Public Class LabelStyle
        Inherits DBObject

        Public Property Name As String
    End Class

End Namespace
