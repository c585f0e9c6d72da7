' Builds the species and reaction parts of the report as XML, reading the live model through
' ControlContext and appending data elements and tables to nodes passed in by the caller.
' PopulateSpeciesMainTab writes the property calculation option, then either a bare component list
' (for "Rigorous") or a per-component property table followed by an optional precipitation table.
' BuildReactionModels gives each reaction model its own node and each reaction its own tab, while
' PopulateReactionConfiguration writes every reaction of one resolved object onto a single tab.
' Both routes pass each reaction to PopulateReaction. Every row is created from the shared xDoc,
' so all output nodes belong to that document.
Imports System.Xml

Partial Class Reporter

    Private Sub PopulateSpeciesMainTab(ByRef tab As XmlNode)
        Dim d As XmlNode
        Dim PPName As String = ""



        Dim run As Object
        Dim PropMethod As String = ControlContext.Prop.PropOption.value
        run = ControlContext.Prop.PropOption
        d = BuildDataElement("Property calculation option", run, False)
        tab.AppendChild(d)
        ' Only the exact string "Rigorous" selects the short listing; any other value, including
        ' an empty one, takes the full property table branch.
        If PropMethod = "Rigorous" Then
            ' The property method name is item 1 of the OPSET option of the component list.
            PPName = ControlContext.ComponentList.Option("OPSET").Item(1)
            d = BuildDataElement("Property method", PPName, "")
            tab.AppendChild(d)
            Dim name As String
            Dim table As XmlNode
            Dim row As XmlNode
            table = BuildTable("Components")
            tab.AppendChild(table)
            Dim runs As Object
            row = BuildTableHeaderRow()
            table.AppendChild(row)
            d = BuildRowDataElement(1, "Name", "Name")
            row.AppendChild(d)
            runs = ControlContext.componentlist.components
            ' The table gets one row per component name, and the name is the only column.
            For Each name In runs
                row = xDoc.CreateElement("Row")
                table.AppendChild(row)
                d = BuildRowDataElement(1, name, "")
                row.AppendChild(d)
            Next
        Else

            Dim table As XmlNode
            Dim row As XmlNode
            table = BuildTable("Components")
            tab.AppendChild(table)
            Dim runs As Object
            row = BuildTableHeaderRow()
            table.AppendChild(row)
            d = BuildRowDataElement(1, "Component Name", "")
            row.AppendChild(d)
            d = BuildRowDataElement(2, "Primary phase", "")
            row.AppendChild(d)
            d = BuildRowDataElement(3, "Molecular Wt.", "")
            row.AppendChild(d)
            d = BuildRowDataElement(4, "Density", "")
            row.AppendChild(d)
            d = BuildRowDataElement(5, "Heat capacity", "")
            row.AppendChild(d)
            d = BuildRowDataElement(6, "Henry constant", "")
            row.AppendChild(d)

            runs = ControlContext.componentlist.components
            Dim name As String
            Dim Prop As Object
            Dim prop1 As Object
            Prop = ControlContext.Prop


            ' The units row sits between the header and the data rows. It is created before the
            ' loop but filled only on the first pass, so with no components it stays an empty
            ' element.
            row = xDoc.CreateElement("UnitsRow")
            table.AppendChild(row)

            Dim Counter As Integer = 1
            For Each name In runs
                prop1 = Prop.Components(name)
                ' The units come from the first component only and head the whole column, so later
                ' components are shown under those units.
                If Counter = 1 Then
                    d = BuildRowDataElement(1, "", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(2, "", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(3, "", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(4, prop1.Rhom.units, "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(5, prop1.cp_mass.units, "")
                    row.AppendChild(d)
                    ' The Henry constant column takes its unit text from Hunits.value rather than
                    ' from a units property on H.
                    d = BuildRowDataElement(6, prop1.Hunits.value, "")
                    row.AppendChild(d)
                End If
                row = xDoc.CreateElement("Row")
                table.AppendChild(row)
                d = BuildRowDataElement(1, name, "")
                row.AppendChild(d)
                d = BuildRowDataElement(2, prop1.PrimaryPhase.value, "")
                row.AppendChild(d)
                d = BuildRowDataElement(3, FormatValue(prop1.MW.value), "")
                row.AppendChild(d)
                ' Density and heat capacity are read in "CurrentUnits" so that the figures agree
                ' with the unit text placed in the units row.
                d = BuildRowDataElement(4, FormatValue(prop1.Rhom.value("CurrentUnits")), "")
                row.AppendChild(d)
                d = BuildRowDataElement(5, FormatValue(prop1.Cp_mass.value("CurrentUnits")), "")
                row.AppendChild(d)
                d = BuildRowDataElement(6, FormatValue(prop1.H.value), "")
                row.AppendChild(d)
                ' Counter only marks the first pass; its final value is not used.
                Counter = Counter + 1
            Next

            Counter = 1
            Dim precipSolids As Object

            ' The basis element and the precipitation table are built inside the loop on its first
            ' pass. With no precipitating components, neither of them appears on the tab.
            precipSolids = Prop.PrecipitatingComps.value
            For Each name In precipSolids
                If Counter = 1 Then
                    run = ControlContext.Prop.SolidBasis
                    d = BuildDataElement("Solubility product basis", run, False)
                    tab.AppendChild(d)
                    ' table now refers to the new table; the components table is already attached
                    ' to tab, so the rows below go into the precipitation table.
                    table = BuildTable("Precipitation/Solubility")
                    tab.AppendChild(table)
                    row = BuildTableHeaderRow()
                    table.AppendChild(row)
                    d = BuildRowDataElement(1, "Dissolved Component", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(2, "Precipitated solid", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(3, "A", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(4, "B", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(5, "C", "")
                    row.AppendChild(d)
                    d = BuildRowDataElement(6, "D", "")
                    row.AppendChild(d)
                End If
                prop1 = Prop.Components(name)
                row = xDoc.CreateElement("Row")
                table.AppendChild(row)
                d = BuildRowDataElement(1, name, "")
                row.AppendChild(d)
                ' The precipitated solid is looked up by the dissolved component's name, so each
                ' row pairs a component with its own solid.
                d = BuildRowDataElement(2, Prop.PrecipitatedSolid(name).value, "")
                row.AppendChild(d)
                d = BuildRowDataElement(3, FormatValue(prop1.KpA.value), "")
                row.AppendChild(d)
                d = BuildRowDataElement(4, FormatValue(prop1.KpB.value), "")
                row.AppendChild(d)
                d = BuildRowDataElement(5, FormatValue(prop1.KpC.value), "")
                row.AppendChild(d)
                d = BuildRowDataElement(6, FormatValue(prop1.KpD.value), "")
                row.AppendChild(d)
                Counter = Counter + 1
            Next

        End If

    End Sub

    Private Sub BuildReactionModels(ByRef head As XmlNode)
        Dim modelnodes As XmlNode
        Dim tab As XmlNode
        Dim rm As Object

        ' rm first holds the set of model names and is reassigned inside the loop below.
        rm = ControlContext.ReactionModelsSet.value
        Const lab As String = "Reaction Model"

        ' BuildNodes runs first with the same label that FindNode later uses to find each model's
        ' node under head.
        BuildNodes(head, "ReactionModelsSet", lab, "ReactionModelsValid", False)
        For Each model As String In rm
            modelnodes = FindNode(model, lab, head)
            ' Reassigning rm does not disturb the outer loop, because VB evaluates a For Each
            ' collection once, before the first pass; from here on rm refers to the resolved
            ' reaction model.
            rm = ControlContext.Application.Simulation.Flowsheet.Resolve("Reactions." & model)
            For Each rxn As String In rm.RxnSet.value
                tab = BuildTab("Reaction " & rxn)
                PopulateReaction(tab, rm, rxn)
                modelnodes.AppendChild(tab)
            Next
        Next
    End Sub

    ''' <summary>
    ''' route is resolved on the flowsheet each time this is called. The reactions are appended in
    ''' RxnSet order, one after another on the same tab.
    ''' </summary>
    Private Sub PopulateReactionConfiguration(ByRef tab As XmlNode, ByVal route As String)
        Dim obj As Object = ControlContext.Application.Simulation.Flowsheet.Resolve(route)
        For Each rxn As String In obj.RxnSet.value
            PopulateReaction(tab, obj, rxn)
        Next
    End Sub

    ''' <summary>
    ''' Appends one reaction of the reaction model rm to tab: its name and type, the kinetic
    ''' constants of a kinetic reaction, then a table of stoichiometric coefficients and orders.
    ''' The name comes first because PopulateReactionConfiguration puts every reaction on one tab.
    ''' </summary>
    Private Sub PopulateReaction(ByRef tab As XmlNode, ByVal rm As Object, ByVal rxn As String)
        Dim d As XmlNode
        Dim run As Object
        Dim reaction As Object
        Dim table As XmlNode
        Dim row As XmlNode
        Dim name As String
        Dim runs As Object

        reaction = rm.Rxn(rxn)
        d = BuildDataElement("Reaction", rxn, "")
        tab.AppendChild(d)
        run = reaction.RxnType
        d = BuildDataElement("Reaction type", run, False)
        tab.AppendChild(d)
        ' Only a "Kinetic" reaction adds its pre-exponential factor and activation energy; any
        ' other type goes straight to the stoichiometry table.
        If run.value = "Kinetic" Then
            run = reaction.k0
            d = BuildDataElement("Pre-exponential factor", run, False)
            tab.AppendChild(d)
            run = reaction.Ea
            ' The activation energy passes True as the third argument, whereas the other data
            ' elements here pass False.
            d = BuildDataElement("Activation energy", run, True)
            tab.AppendChild(d)
        End If

        table = BuildTable("Stoichiometry")
        tab.AppendChild(table)
        row = BuildTableHeaderRow()
        table.AppendChild(row)
        d = BuildRowDataElement(1, "Component", "Name")
        row.AppendChild(d)
        d = BuildRowDataElement(2, "Coefficient", "Coefficient")
        row.AppendChild(d)
        d = BuildRowDataElement(3, "Order", "Order")
        row.AppendChild(d)

        ' Rows cover every component in the component list, not only those taking part in the
        ' reaction, so Stoich and Order are read for each name.
        runs = ControlContext.ComponentList.components
        For Each name In runs
            row = xDoc.CreateElement("Row")
            table.AppendChild(row)
            d = BuildRowDataElement(1, name, "")
            row.AppendChild(d)
            d = BuildRowDataElement(2, FormatValue(reaction.Stoich(name).value), "")
            row.AppendChild(d)
            d = BuildRowDataElement(3, FormatValue(reaction.Order(name).value), "")
            row.AppendChild(d)
        Next
        ' SetWidth is called once, after all rows have been added to the table.
        SetWidth(table)
    End Sub
End Class
