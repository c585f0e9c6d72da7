' Stand-in for the modeling host, which can't be had here: the simulation of the active document.
Imports AspenCustomModelerLibrary

''' <summary>
''' The simulation: its flowsheet, run mode, state and run clock, from the document's settings.
''' </summary>
Public Class HostSimulation
    Implements AspenModelerSimulation

    Private ReadOnly mHost As HostApplication
    Private ReadOnly mDocument As HostDocument
    Private mRunMode As Object
    Private mState As Object = "Ready"

    Friend Sub New(ByVal host As HostApplication, ByVal document As HostDocument)
        mHost = host
        mDocument = document
        mRunMode = document.Setting("RunMode", "Dynamic")
    End Sub

    Public Property Problem() As Object Implements IAspenModelerDocument.Problem
        Get
            Throw New NotSupportedException("Problem")
        End Get
        Set(ByVal value As Object)
            Throw New NotSupportedException("Problem")
        End Set
    End Property

    Public Property Flowsheet() As Object Implements IAspenModelerDocument.Flowsheet
        Get
            Return mDocument.Flowsheet
        End Get
        Set(ByVal value As Object)
            Throw New NotSupportedException("Flowsheet")
        End Set
    End Property

    Public Property RunMode() As Object Implements IAspenModelerDocument.RunMode
        Get
            Return mRunMode
        End Get
        Set(ByVal value As Object)
            mRunMode = value
        End Set
    End Property

    Public Property State() As Object Implements IAspenModelerDocument.State
        Get
            Return mState
        End Get
        Set(ByVal value As Object)
            mState = value
        End Set
    End Property

    ''' <summary>
    ''' Resumes the run: the state is Running and the sinks get OnRunStarted.
    ''' </summary>
    Public Sub Run(ByVal cvWait As Object, Optional ByVal cvRunScript As Object = Nothing) Implements IAspenModelerDocument.Run
        mState = "Running"
        mHost.Msg("Run resumed")
        mHost.RaiseHostEvent(2048)
    End Sub

    Public Function Optimization() As Object Implements IAspenModelerDocument.Optimization
        Return New HostOptimization(CBool(mDocument.Setting("Optimization.IsDynamic", False)))
    End Function

    Public ReadOnly Property Time() As Double Implements AspenModelerSimulation.Time
        Get
            Return CDbl(mDocument.Setting("Time", 0.0))
        End Get
    End Property

    Public ReadOnly Property DisplayTime() As Double Implements AspenModelerSimulation.DisplayTime
        Get
            Return Time
        End Get
    End Property

    Public ReadOnly Property ExperimentTimeUnit() As String Implements AspenModelerSimulation.ExperimentTimeUnit
        Get
            Return CStr(mDocument.Setting("ExperimentTimeUnit", "hr"))
        End Get
    End Property

    Public Sub Interrupt(ByVal cvWait As Object) Implements AspenModelerSimulation.Interrupt
        mState = "Paused"
        mHost.Msg("Run interrupted")
    End Sub
End Class

''' <summary>
''' The optimization of the simulation, as far as a dynamic optimization is concerned.
''' </summary>
Public Class HostOptimization
    Public ReadOnly Property IsDynamic As Boolean

    Friend Sub New(ByVal isDynamic As Boolean)
        Me.IsDynamic = isDynamic
    End Sub
End Class
