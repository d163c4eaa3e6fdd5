' Stand-in for the CAD host's managed API (Autodesk.AutoCAD.Runtime): command registration and loading of a
' plug-in assembly, as the host does it, written from the plug-in's calls.
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>
    ''' Carries only a message. The host's Runtime.Exception is built from an ErrorStatus and
    ''' exposes it; this stub has no ErrorStatus.
    ''' </summary>
    Public Class Exception
        Inherits System.Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class RXClass
        Private ReadOnly pDxfName As String
        Friend Sub New(ByVal dxfName As String)
            pDxfName = dxfName
        End Sub
        Public ReadOnly Property DxfName As String
            Get
                Return pDxfName
            End Get
        End Property
    End Class

    <Flags()>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPaperSpace = &H40
        NoBlockEditor = &H8000000
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public Sub New(ByVal globalName As String)
            Me.GlobalName = globalName
        End Sub
        Public Sub New(ByVal globalName As String, ByVal flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    Public NotInheritable Class ExtensionLoader

        Friend Shared ReadOnly Commands As New Dictionary(Of String, Reflection.MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Friend Shared ReadOnly Applications As New List(Of IExtensionApplication)

        ''' <summary>
        ''' Registers the assembly's commands, then creates its extension applications and calls
        ''' Initialize; an exception there is reported and the commands stay.
        ''' </summary>
        Public Shared Sub Load(ByVal fileName As String)
            Dim asm As Reflection.Assembly = Reflection.Assembly.LoadFrom(fileName)
            For Each t As Type In asm.GetTypes
                For Each m As Reflection.MethodInfo In t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance)
                    For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        Commands(a.GlobalName) = m
                    Next
                Next
            Next
            For Each t As Type In asm.GetTypes
                If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IExtensionApplication).IsAssignableFrom(t) Then
                    Dim app As IExtensionApplication = DirectCast(Activator.CreateInstance(t), IExtensionApplication)
                    Applications.Add(app)
                    Try
                        app.Initialize()
                    Catch ex As System.Exception
                        Console.WriteLine(vbLf & "Exception in " & t.FullName & ".Initialize: " & ex.Message)
                    End Try
                End If
            Next
        End Sub

    End Class

End Namespace
