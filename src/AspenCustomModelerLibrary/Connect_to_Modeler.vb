' Declares the COM dispatch interfaces through which .NET code drives the modeler and listens to
' it. A client holds an AspenCustomModeler, reads its Simulation to reach the document members and
' the run clock, and calls Run or Interrupt on it. IAspenModelerEvents is the shape an event sink
' takes, registered with AddEventSink and dropped with RemoveEventSink. The GUIDs and DispIds are
' what bind each member to the modeler's dispatch table, so they must stay exactly as written.
Option Explicit On
Imports BSPCycleManager
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Global.AspenCustomModelerLibrary

'''****************************************************************************************
''' IAspenModelerDocument is the main automation interface of the modeler document.
'''****************************************************************************************
<ComImport()> _
<Guid("BD643FF1-1C54-11D0-94D0-00C0DF499899")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
<DefaultMember("Problem")> Public Interface IAspenModelerDocument
    '   Specifies the Problem object
    <DispId(0)> _
    Property Problem() As Object
    'Specifies the Flowsheet object.
    <DispId(1)> Property Flowsheet() As Object
    'Returns or sets the current run mode of the simulation.
    <DispId(65544)> Property RunMode() As Object
    'Returns or sets the current state of the simulation.
    <DispId(65547)> Property State() As Object
    'Executes the run.
    <PreserveSig()> <DispId(67598)> Sub Run(<[In](), MarshalAs(UnmanagedType.Struct)> ByVal cvWait As Object, <[In](), [Optional](), MarshalAs(UnmanagedType.Struct)> ByVal cvRunScript As Object)
    ''' <summary>
    ''' The result is marshalled as an IDispatch pointer, so callers get a late-bound object.
    ''' PreserveSig keeps the signature as declared instead of having interop rewrite it around an
    ''' HRESULT.
    ''' </summary>
    <PreserveSig()> <DispId(67611)> Function Optimization() As <MarshalAs(UnmanagedType.IDispatch)> Object
End Interface

'''****************************************************************************************
''' IAspenModelerEvents is the event interface raised by the modeler document.
'''****************************************************************************************
<ComImport()> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
<Guid("E85043BD-0E9D-11D3-82C4-00104B468DE2")> _
Public Interface IAspenModelerEvents
    ''' <summary>
    ''' The event DispIds run consecutively from 2048 to 2066. A sink must answer to these exact
    ''' ids, not to the method names.
    ''' </summary>
    <PreserveSig()> <DispId(2048)> Sub OnRunStarted()
    <PreserveSig()> <DispId(2049)> Sub OnRunPaused()
    <PreserveSig()> <DispId(2050)> Sub OnHasQuit()
    <PreserveSig()> <DispId(2051)> Sub OnHasSaved()
    ''' <summary>
    ''' Path arguments arrive as VARIANTs (UnmanagedType.Struct), so the handler receives an Object
    ''' and must convert it to a string itself.
    ''' </summary>
    <PreserveSig()> <DispId(2052)> Sub OnSavedAs(<MarshalAs(UnmanagedType.Struct)> ByVal sPath As Object)
    <PreserveSig()> <DispId(2053)> Sub OnOpened(<MarshalAs(UnmanagedType.Struct)> ByVal sPath As Object)
    <PreserveSig()> <DispId(2054)> Sub OnNew()
    <PreserveSig()> <DispId(2055)> Sub OnRunModeChanged(<MarshalAs(UnmanagedType.Struct)> ByVal sRunMode As Object)
    <PreserveSig()> <DispId(2056)> Sub OnNewBlock(<MarshalAs(UnmanagedType.Struct)> ByVal sBlockName As Object)
    <PreserveSig()> <DispId(2057)> Sub OnNewStream(<MarshalAs(UnmanagedType.Struct)> ByVal sStreamName As Object)
    <PreserveSig()> <DispId(2058)> Sub OnDeletedBlock(<MarshalAs(UnmanagedType.Struct)> ByVal sBlockName As Object)
    <PreserveSig()> <DispId(2059)> Sub OnDeletedStream(<MarshalAs(UnmanagedType.Struct)> ByVal sStreamName As Object)
    <PreserveSig()> <DispId(2060)> Sub OnUomSetChanged(<MarshalAs(UnmanagedType.Struct)> ByVal sUomSetName As Object)
    <PreserveSig()> <DispId(2061)> Sub OnStreamConnected(<MarshalAs(UnmanagedType.Struct)> ByVal sStreamName As Object)
    ''' <summary>
    ''' Two VARIANTs arrive in a fixed order: the variable name first, then the name of the changed
    ''' attribute.
    ''' </summary>
    <PreserveSig()> <DispId(2062)> Sub OnUserChangedVariable(<MarshalAs(UnmanagedType.Struct)> ByVal sVariableName As Object, <MarshalAs(UnmanagedType.Struct)> ByVal sAttributeName As Object)
    <PreserveSig()> <DispId(2063)> Sub OnStreamDisconnected(<MarshalAs(UnmanagedType.Struct)> ByVal sStreamName As Object)
    <PreserveSig()> <DispId(2064)> Sub OnStepComplete()
    <PreserveSig()> <DispId(2065)> Sub OnRewindorCopyValues()
    ''' <summary>
    ''' The user string is passed on as an untyped VARIANT, the same as the other name arguments.
    ''' </summary>
    <PreserveSig()> <DispId(2066)> Sub OnUserEvent(<MarshalAs(UnmanagedType.Struct)> ByVal sUserString As Object)
End Interface

'''****************************************************************************************
''' AspenCustomModeler is the modeler application as the cycle manager and the reporter use it.
'''****************************************************************************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface AspenCustomModeler
    ''' <summary>
    ''' Typed as AspenModelerSimulation, so one reference gives both the clock members and every
    ''' inherited document member.
    ''' </summary>
    ReadOnly Property Simulation() As AspenModelerSimulation
    ''' <summary>
    ''' Returned as a plain Object, so its members are reached late-bound.
    ''' </summary>
    ReadOnly Property ActiveDocument() As Object
    ReadOnly Property AppName() As String
    Sub Msg(ByVal sMessage As String)
    ''' <summary>
    ''' The sink is untyped here; an object implementing IAspenModelerEvents fits the event DispIds
    ''' above. Pass that same instance to RemoveEventSink.
    ''' </summary>
    Sub AddEventSink(ByVal oSink As Object)
    Sub RemoveEventSink(ByVal oSink As Object)
End Interface

'''****************************************************************************************
''' AspenModelerSimulation is the simulation of the active document, with its run clock.
'''****************************************************************************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface AspenModelerSimulation
    Inherits IAspenModelerDocument
    ''' <summary>
    ''' Time and DisplayTime are both Doubles. ExperimentTimeUnit gives the unit name as a string.
    ''' </summary>
    ReadOnly Property Time() As Double
    ReadOnly Property DisplayTime() As Double
    ReadOnly Property ExperimentTimeUnit() As String
    ''' <summary>
    ''' cvWait is an Object, marshalled the same way as Run's cvWait.
    ''' </summary>
    Sub Interrupt(ByVal cvWait As Object)
End Interface

End Namespace
