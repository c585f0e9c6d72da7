' Fills report tabs for the overhead section: the second condenser, the reflux specification with
' its optional drum, and the drum level controllers. Each routine reads late-bound objects from
' ControlContext and passes each item to BuildDataElement with a caption and a flag. It then
' appends the result to the tab node it was given, so the order of appends sets the row order in
' the tab. Which items appear depends on the text of selector values such as the condenser type,
' the specification type and the phase setting. Captions are fixed strings here, independent of
' the item they label.
Imports System.Xml

Partial Friend Class Reporter

  ''' <summary>
  ''' Writes the condenser type, then any partial-condenser details, then any subcooling details,
  ''' all from the first entry of Condenser2. The tab node is only appended to and never reassigned.
  ''' </summary>
  Private Sub PopulateCondenser2Tab(ByRef tab As XmlNode)
    Dim el As XmlNode
    Dim condenser As Object = ControlContext.Condenser2(1)
    Dim ItemProperty As Object = ControlContext.Condenser2(1).condensertype
    el = BuildDataElement("Second Condenser type", ItemProperty, False)
    tab.AppendChild(el)
    ' A "Total" condenser adds nothing more in this block, and any unmatched type text is skipped
    ' the same way. The subcooling block below still runs in every case.
    Select Case ItemProperty.value.ToString
      Case "Total"
      Case "Partial"
        ItemProperty = condenser.PartialSpec
        el = BuildDataElement("Partial 2nd condenser specification", ItemProperty, False)
        tab.AppendChild(el)
        ' The partial specification chooses the follow-up rows: one row for a temperature or
        ' vapor-fraction spec, or six for a coolant-temperature spec. Any other value adds only
        ' the specification row itself.
        Select Case ItemProperty.value.ToString
          Case "Temperature"
            ItemProperty = condenser.T
            el = BuildDataElement("Temperature", ItemProperty, True)
            tab.AppendChild(el)
          Case "Vapor fraction"
            ItemProperty = condenser.Vfr
            el = BuildDataElement("Vapor fraction", ItemProperty, False)
            tab.AppendChild(el)
          ' A coolant-temperature spec reports the heat-transfer inputs instead of a target value:
          ' both coefficients, the area, and the coolant's inlet temperature, mass flow and heat
          ' capacity.
          Case "Coolant temperature"
            ItemProperty = condenser.UCond
            el = BuildDataElement("Condensing coefficient", ItemProperty, True)
            tab.AppendChild(el)
            ItemProperty = condenser.USub
            el = BuildDataElement("Subcooling coefficient", ItemProperty, True)
            tab.AppendChild(el)
            ItemProperty = condenser.A
            el = BuildDataElement("Area", ItemProperty, True)
            tab.AppendChild(el)
            ItemProperty = condenser.TCoolIn
            el = BuildDataElement("Coolant inlet temperature", ItemProperty, True)
            tab.AppendChild(el)
            ItemProperty = condenser.FCool
            el = BuildDataElement("Coolant mass flow", ItemProperty, True)
            tab.AppendChild(el)
            ItemProperty = condenser.CpCool
            el = BuildDataElement("Coolant heat capacity", ItemProperty, True)
            tab.AppendChild(el)
        End Select
    End Select

    ' Subcooling is read whether the condenser is total or partial. If a partial temperature spec
    ' was also chosen, condenser.T is appended a second time under the same caption.
    ItemProperty = condenser.SubCSpec
    ' Only a value other than "None" adds the subcooling rows. The comparison runs on the
    ' late-bound value, not on its ToString result.
    If ItemProperty.value <> "None" Then
      el = BuildDataElement("Subcooled specification", ItemProperty, False)
      tab.AppendChild(el)
      Select Case ItemProperty.value.ToString
        Case "Temperature"
          ItemProperty = condenser.T
          el = BuildDataElement("Temperature", ItemProperty, True)
          tab.AppendChild(el)
        Case "Degree of subcooling"
          ItemProperty = condenser.SubCooling
          el = BuildDataElement("Degree of subcooling", ItemProperty, True)
          tab.AppendChild(el)
      End Select
    End If
  End Sub

  ''' <summary>
  ''' Writes the reflux specification type and its value or values, then the reflux-drum flag. Drum
  ''' geometry follows only when holdups are calculated.
  ''' </summary>
  Private Sub PopulateRefluxTab(ByRef tab As XmlNode)
    Dim el As XmlNode
    Dim RefluxSpec As Object = ControlContext.Split
    ' The phase setting decides the number of rows: "Vapor-Liquid" gives one row per quantity. Any
    ' other text gives two rows, labelled liquid 1 and liquid 2, from the properties suffixed 1
    ' and 2.
    Dim SystemPhase As String = ControlContext.ValidPhases.value
    Dim ItemProperty As Object = RefluxSpec.SpecType
    el = BuildDataElement("Reflux specification", ItemProperty, False)
    tab.AppendChild(el)
    ' Each of the five recognised spec types maps to matching property names on the Split object.
    ' An unrecognised type leaves only the specification row.
    Select Case ItemProperty.value.ToString
      Case "Reflux ratio"
        If SystemPhase = "Vapor-Liquid" Then
          ItemProperty = RefluxSpec.RefluxRatio
          el = BuildDataElement("Reflux ratio", ItemProperty, False)
          tab.AppendChild(el)
        Else
          ItemProperty = RefluxSpec.RefluxRatio1
          el = BuildDataElement("Reflux ratio liquid 1", ItemProperty, False)
          tab.AppendChild(el)
          ItemProperty = RefluxSpec.RefluxRatio2
          el = BuildDataElement("Reflux ratio liquid 2", ItemProperty, False)
          tab.AppendChild(el)
        End If
      Case "Distillate mass flow rate"
        If SystemPhase = "Vapor-Liquid" Then
          ItemProperty = RefluxSpec.FmRDist
          el = BuildDataElement("Distillate mass flow rate", ItemProperty, True)
          tab.AppendChild(el)
        Else
          ItemProperty = RefluxSpec.FmRDist1
          el = BuildDataElement("Distillate mas flow rate liquid 1", ItemProperty, True)
          tab.AppendChild(el)
          ItemProperty = RefluxSpec.FmRDist2
          el = BuildDataElement("Distillate mass flow rate liquid 2", ItemProperty, True)
          tab.AppendChild(el)
        End If
      Case "Reflux mass flow rate"
        If SystemPhase = "Vapor-Liquid" Then
          ItemProperty = RefluxSpec.FmRReflux
          el = BuildDataElement("Reflux mass flow rate", ItemProperty, True)
          tab.AppendChild(el)
        Else
          ItemProperty = RefluxSpec.FmRReflux1
          el = BuildDataElement("Reflux mass flow rate liquid 1", ItemProperty, True)
          tab.AppendChild(el)
          ItemProperty = RefluxSpec.FmRReflux2
          el = BuildDataElement("Reflux mass flow rate liquid 2", ItemProperty, True)
          tab.AppendChild(el)
        End If
      Case "Distillate mole flow rate"
        If SystemPhase = "Vapor-Liquid" Then
          ItemProperty = RefluxSpec.FRDist
          el = BuildDataElement("Distillate mole flow rate", ItemProperty, True)
          tab.AppendChild(el)
        Else
          ItemProperty = RefluxSpec.FRDist1
          el = BuildDataElement("Distillate mole flow rate liquid 1", ItemProperty, True)
          tab.AppendChild(el)
          ItemProperty = RefluxSpec.FRDist2
          el = BuildDataElement("Distillate mole flow rate liquid 2", ItemProperty, True)
          tab.AppendChild(el)
        End If
      Case "Reflux mole flow rate"
        If SystemPhase = "Vapor-Liquid" Then
          ItemProperty = RefluxSpec.FRReflux
          el = BuildDataElement("Reflux mole flow rate", ItemProperty, True)
          tab.AppendChild(el)
        Else
          ItemProperty = RefluxSpec.FRReflux1
          el = BuildDataElement("Reflux mole flow rate liquid 1", ItemProperty, True)
          tab.AppendChild(el)
          ItemProperty = RefluxSpec.FRReflux2
          el = BuildDataElement("Reflux mole flow rate liquid 2", ItemProperty, True)
          tab.AppendChild(el)
        End If
    End Select
    ' The drum-present row is added whatever the reflux specification was.
    ItemProperty = ControlContext.RefluxDrum
    el = BuildDataElement("Reflux drum present", ItemProperty, False)
    tab.AppendChild(el)
    ' Geometry rows need both conditions. VB's And evaluates both sides, so PressureHoldups is
    ' read even when the drum flag is not "Yes".
    If ItemProperty.value = "Yes" And ControlContext.PressureHoldups.value = "Calculated" Then
      ' RefluxSpec is reused to hold the first drum entry, so the Split object is no longer
      ' reachable past this point in the routine.
      RefluxSpec = ControlContext.Drum(1)
      ItemProperty = RefluxSpec.Orientation
      el = BuildDataElement("Reflux drum orientation", ItemProperty, False)
      tab.AppendChild(el)
      ItemProperty = RefluxSpec.HeadType
      el = BuildDataElement("Reflux drum head type", ItemProperty, False)
      tab.AppendChild(el)
      ItemProperty = RefluxSpec.Diameter
      el = BuildDataElement("Reflux drum diameter", ItemProperty, True)
      tab.AppendChild(el)
      ItemProperty = RefluxSpec.Length
      el = BuildDataElement("Reflux drum length", ItemProperty, True)
      tab.AppendChild(el)
      ItemProperty = RefluxSpec.V
      el = BuildDataElement("Reflux drum volume", ItemProperty, True)
      tab.AppendChild(el)
    End If
  End Sub

  ''' <summary>
  ''' Uses the same drum-present and calculated-holdup test as the drum geometry rows. The level tab
  ''' is therefore filled exactly when the drum details are reported.
  ''' </summary>
  Private Sub PopulateRefluxLevelTab(ByRef tab As XmlNode)
    'Only add tab for reflux drum with calculated holdup
    If ControlContext.RefluxDrum.value = "Yes" And ControlContext.PressureHoldups.value = "Calculated" Then
      Dim el As XmlNode
      Dim RDLvlCtrl As Object
      Dim SystemPhase As String = ControlContext.ValidPhases.value
      Dim ItemProperty As Object
      ' A vapor-liquid system has one level controller, "DrumLevel", giving five rows. Any other
      ' phase setting reads "DrumLevel1" and then "DrumLevel2", giving ten rows: the same five
      ' captions twice, with nothing in the captions to separate the two liquids.
      If SystemPhase = "Vapor-Liquid" Then
        RDLvlCtrl = ControlContext.Cont("DrumLevel")
        ' Each controller contributes set point, gain, integral time, derivative time and maximum
        ' outlet flow, always in that order. Gain is the only one passed with False.
        ItemProperty = RDLvlCtrl.SPo
        el = BuildDataElement("Set point", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.Gain
        el = BuildDataElement("Gain", ItemProperty, False)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.IntegralTime
        el = BuildDataElement("Integral time", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.DerivTime
        el = BuildDataElement("Derivative time", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.OPMax
        el = BuildDataElement("Maximum outlet flow", ItemProperty, True)
        tab.AppendChild(el)

      Else
        'add stuff for second phase
        RDLvlCtrl = ControlContext.Cont("DrumLevel1")
        ItemProperty = RDLvlCtrl.SPo
        el = BuildDataElement("Set point", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.Gain
        el = BuildDataElement("Gain", ItemProperty, False)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.IntegralTime
        el = BuildDataElement("Integral time", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.DerivTime
        el = BuildDataElement("Derivative time", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.OPMax
        el = BuildDataElement("Maximum outlet flow", ItemProperty, True)
        tab.AppendChild(el)
        '-------------------------continue with second phase
        RDLvlCtrl = ControlContext.Cont("DrumLevel2")
        ItemProperty = RDLvlCtrl.SPo
        el = BuildDataElement("Set point", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.Gain
        el = BuildDataElement("Gain", ItemProperty, False)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.IntegralTime
        el = BuildDataElement("Integral time", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.DerivTime
        el = BuildDataElement("Derivative time", ItemProperty, True)
        tab.AppendChild(el)
        ItemProperty = RDLvlCtrl.OPMax
        el = BuildDataElement("Maximum outlet flow", ItemProperty, True)
        tab.AppendChild(el)
      End If

    End If
  End Sub

End Class
