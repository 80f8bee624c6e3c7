''' <summary>
''' Describes one layer of a buildup by its type and optional numeric inputs, and computes the
''' layer's load g from them. Each numeric input is a nullable Double whose getter returns 0 when it
''' is unset. A matching ShouldSerialize method lets the XML serializer skip unset values. Every
''' setter except userDefined's marks the layer as user-defined unless Application.Serialising is
''' True, so loading code must raise that flag first. getArray exports the same values, optionally
''' followed by R1C1 worksheet formulas, in the column order that buildup.fromData reads back.
''' </summary>
Public Class layer
    Public Enum LayerTypes
        Gewichtsangabe = 1
        Schichtstaerke = 2
        Querschnittslage = 3
        Balkenlage = 4
    End Enum

    Private p_LayerType As LayerTypes
    Private p_name As String
    Private p_gamma As Double?
    Private p_b As Double?
    Private p_h As Double?
    Private p_A As Double?
    Private p_e As Double?
    Private p_gDirect As Double?
    Private p_lambda As Double?
    Private p_mu As Double?
    Private p_sd As Double?
    Private p_c As Double?
    Private p_r As Double?
    Private p_comment As String
    Private p_isInterior As Boolean
    Private p_userDefined As Boolean

    Public Sub New()
        ' A plain new layer is Gewichtsangabe with gDirect 0, so it weighs nothing, and because
        ' gDirect is now set it is also serialised.
        layerType = LayerTypes.Gewichtsangabe
        gDirect = 0
    End Sub
    Public Sub New(ByVal LayerType As LayerTypes)
        Me.layerType = LayerType
    End Sub
    Public Sub New(ByVal name As String, LayerType As LayerTypes, ParamArray args() As Object)
        Me.name = name
        Me.layerType = LayerType
        ' args are read by position for each type: Gewichtsangabe takes gDirect; Schichtstaerke
        ' takes gamma, h; Balkenlage takes gamma, b, h, e; Querschnittslage takes gamma, A, e.
        ' Fewer args than the type reads raise IndexOutOfRangeException.
        If args.Length > 0 Then
            Select Case LayerType
                Case LayerTypes.Gewichtsangabe
                    gDirect = args(0)
                Case LayerTypes.Schichtstaerke
                    gamma = args(0)
                    h = args(1)
                Case LayerTypes.Balkenlage
                    gamma = args(0)
                    b = args(1)
                    h = args(2)
                    e = args(3)
                Case LayerTypes.Querschnittslage
                    gamma = args(0)
                    A = args(1)
                    e = args(2)
            End Select
        End If

    End Sub
    Public Event changed(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' This is not written to XML, so a loaded layer stays not user-defined as long as Serialising
    ''' is True while it is built.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Public Property userDefined() As Boolean
        Get
            Return p_userDefined
        End Get
        Set(ByVal value As Boolean)
            p_userDefined = value
        End Set
    End Property
    <Xml.Serialization.XmlAttribute()>
    Public Property layerType() As LayerTypes
        Get
            Return p_LayerType
        End Get
        Set(ByVal value As LayerTypes)
            Me.p_LayerType = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Property name() As String
        Get
            Return p_name
        End Get
        Set(ByVal value As String)
            Me.p_name = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Property gamma() As Double
        Get
            ' An unset value reads as 0, so g treats a missing input like a zero.
            Return If(p_gamma.HasValue, p_gamma.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_gamma = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    ''' <summary>
    ''' XmlSerializer looks for ShouldSerialize plus the property name before writing that property,
    ''' and False omits it. A value that was never set therefore stays unset after a round-trip.
    ''' </summary>
    Public Function ShouldSerializegamma() As Boolean
        ShouldSerializegamma = Not p_gamma Is Nothing
    End Function
    Public Property b() As Double
        Get
            Return If(p_b.HasValue, p_b.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_b = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializeb() As Boolean
        ShouldSerializeb = Not p_b Is Nothing
    End Function
    Public Property h() As Double
        Get
            Return If(p_h.HasValue, p_h.Value, 0)

        End Get
        Set(ByVal value As Double)
            p_h = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializeh() As Boolean
        ShouldSerializeh = Not p_h Is Nothing
    End Function
    Public Property A() As Double
        Get
            Return If(p_A.HasValue, p_A.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_A = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializeA() As Boolean
        ShouldSerializeA = Not p_A Is Nothing
    End Function
    Public Property e() As Double
        Get
            Return If(p_e.HasValue, p_e.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_e = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializee() As Boolean
        ShouldSerializee = Not p_e Is Nothing
    End Function
    ''' <summary>
    ''' Unlike the numeric inputs, this is a plain Boolean with no unset state. buildup.gInterior
    ''' adds the g of the layers where it is True.
    ''' </summary>
    Public Property isInterior() As Boolean
        Get
            Return p_isInterior
        End Get
        Set(ByVal value As Boolean)
            p_isInterior = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Property gDirect() As Double
        Get
            Return If(p_gDirect.HasValue, p_gDirect.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_gDirect = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializegDirect() As Boolean
        ShouldSerializegDirect = Not p_gDirect Is Nothing
    End Function
    Public Property lambda() As Double
        Get
            Return If(p_lambda.HasValue, p_lambda.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_lambda = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializelambda() As Boolean
        ShouldSerializelambda = Not p_lambda Is Nothing
    End Function
    Public Property mu() As Double
        Get
            Return If(p_mu.HasValue, p_mu.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_mu = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializemu() As Boolean
        ShouldSerializemu = Not p_mu Is Nothing
    End Function
    Public Property sd() As Double
        Get
            Return If(p_sd.HasValue, p_sd.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_sd = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializesd() As Boolean
        ShouldSerializesd = Not p_sd Is Nothing
    End Function
    Public Property c() As Double
        Get
            Return If(p_c.HasValue, p_c.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_c = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializec() As Boolean
        ShouldSerializec = Not p_c Is Nothing
    End Function
    Public Property r() As Double
        Get
            Return If(p_r.HasValue, p_r.Value, 0)
        End Get
        Set(ByVal value As Double)
            p_r = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    Public Function ShouldSerializer() As Boolean
        ShouldSerializer = Not p_r Is Nothing
    End Function
    Public Property comment() As String
        Get
            Return p_comment
        End Get
        Set(ByVal value As String)
            p_comment = value
            If Not Application.Serialising Then userDefined = True
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property g() As Double
        Get
            Dim result As Double
            ' Gewichtsangabe returns gDirect. Schichtstaerke gives h / 100 * gamma, so h 2 and
            ' gamma 5 give 0.1. Balkenlage gives b/100 * h/100 * gamma / (e/100), so b 10, h 20,
            ' gamma 5, e 50 give 0.1 * 0.2 * 5 / 0.5 = 0.2. Querschnittslage gives A/10000 * gamma
            ' / (e/100), so A 200, gamma 5, e 50 give 0.02 * 5 / 0.5 = 0.2.
            Select Case layerType
                Case LayerTypes.Gewichtsangabe
                    result = gDirect
                Case LayerTypes.Schichtstaerke
                    result = h / 100 * gamma
                Case LayerTypes.Balkenlage
                    ' With e unset or 0, Double division yields Infinity, or NaN when the
                    ' numerator is also 0.
                    result = b / 100 * h / 100 * gamma * 1 / (e / 100)
                Case LayerTypes.Querschnittslage
                    result = A / 100 / 100 * gamma * 1 / (e / 100)
                Case Else
                    result = 0
            End Select
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Columns 0 to 7 are name, gamma, b, h, A, e, gDirect and isInterior, each read through its
    ''' getter, so unset inputs appear as 0. With includeFormulasR1C1, four formula strings in R1C1
    ''' form follow, and their relative offsets point back into the same row.
    ''' </summary>
    Public ReadOnly Property getArray(Optional ByVal includeFormulasR1C1 As Boolean = False) As Object
        Get
            Dim result() As Object
            If includeFormulasR1C1 Then
                ReDim result(11)
            Else
                ReDim result(7)
            End If
            result(0) = name
            result(1) = gamma
            result(2) = b
            result(3) = h
            result(4) = A
            result(5) = e
            result(6) = gDirect
            result(7) = isInterior
            If includeFormulasR1C1 Then
                ' RC[1] is column 9 of the same row, so column 8 looks up an entry at column 9's
                ' value plus one.
                result(8) = "=INDEX(list_AufbauTyp,RC[1]+1)"
                ' RC[-8] to RC[-3] are columns 1 to 6, gamma through gDirect. Column 10 passes the
                ' same six cells, written as RC[-9] to RC[-4], to g.
                result(9) = "=typeIndex(RC[-8],RC[-7],RC[-6],RC[-5],RC[-4],RC[-3])"
                result(10) = "=g(RC[-9],RC[-8],RC[-7],RC[-6],RC[-5],RC[-4])"
                ' Column 11 repeats column 10 when column 7 is TRUE or starts with the lower-cased
                ' first letter of COLUMN7_REPLACEMENT_TRUE, and is 0 otherwise. This mirrors the
                ' test InteriorCellDataToBoolean applies on import.
                result(11) = "=IF(OR(RC[-4]=TRUE,LEFT(LOWER(RC[-4]),1)=""" & LCase(Left(COLUMN7_REPLACEMENT_TRUE, 1)) & """),RC[-1],0)"
            End If
            Return result
        End Get
    End Property
End Class
