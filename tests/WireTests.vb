Imports RenveLio

''' <summary>
''' A wire's layer name tells its category, name, colour and size; its name tells the wiring type.
''' </summary>
Public Class WireTests

    ''' <summary>
    ''' Builds wires in a new drawing from one-unit polylines on given layers and checks what cWire
    ''' reads from each layer name: category, name, colour, size, wiring type and virtual flag.
    ''' </summary>
    <Fact>
    Public Sub LayerName_GivesCategoryNameColourSizeAndWiringType()
        NewDrawing()
        Dim ta = Doc.TransactionManager.StartTransaction
        Dim wire = Function(layer As String) New cWire(ta, Poly(layer, 0, 0, 1, 0))
        Dim full = wire("MRP_Wire_BRIDGE-M_BU_15")
        ' The size segment "15" reads as 1.5, and the invariant culture keeps a decimal point in
        ' the string.
        Assert.Equal({"Wire", "BRIDGE-M", "BU", "1.5", "Brücken"}, {full.Category, full.WireName, full.WireColor, full.WireSize.ToString(Globalization.CultureInfo.InvariantCulture), full.GetVerdrahtungstyp})
        Dim short3 = wire("MRP_CableWires_1x2")
        ' A three-part layer name gives no colour.
        Assert.Equal({"CableWires", "1x2", Nothing, "Externe Kabel"}, {short3.Category, short3.WireName, short3.WireColor, short3.GetVerdrahtungstyp})
        Dim lower = wire("MRP_Wire_jumper_BU_x")
        ' Both a missing size segment and the non-numeric "x" give zero.
        Assert.Equal({0.0, 0}, {short3.WireSize, lower.WireSize})
        Assert.Equal("???", lower.GetVerdrahtungstyp)
        ' The lower-case layer still parses and counts as virtual.
        Assert.Equal({True, False}, {wire("mrp_wire_direct_connection_2").IsVirtual, full.IsVirtual})
    End Sub

End Class
