''' <summary>
''' Resultado del calculo programado para campos
''' </summary>
''' <remarks></remarks>
Public Class cCalcResultadoScript_Campo
        Inherits cCalcResultadoScript

        ''' <summary>
        ''' Marker meaning the script never assigned a value, so "not set" stays distinct
        ''' from Nothing and from an empty string.
        ''' </summary>
        Protected pValor = "[@valmelor!notset]"
        Protected pLabel As String = Nothing
        ''' <summary>
        ''' The integer flags are tri-state: -1 not set, 0 false, 1 true.
        ''' </summary>
        Protected pEscritura As Integer = -1
        Protected pFoco As Integer = -1
        Protected pVisible As Integer = -1
        Protected pMensaje As String = String.Empty
        Protected pObligatorio As Integer = -1
        Protected pNivelError As Integer = -1
        Protected pCssClass As String = String.Empty

        ''' <summary>
        ''' Representa el valor del campo, puede alterar el valor original que tiene el campo
        ''' </summary>
        ''' <value>Valor que se desea poner al campo</value>
        ''' <remarks>Si el dato que se pasa es numerico o fecha o boleano puede dar error aunque hay rutinas de transformacion
        ''' que intentan que no</remarks>
        Public Property value() As Object
                Get
                        Return pValor
                End Get
                Set(ByVal value As Object)
                        pValor = value
                End Set
        End Property
        ''' <summary>
        ''' Permite alterar el Label del campo
        ''' </summary>
        ''' <value>Cadena de latexto a utilizar en el label</value>
        ''' <remarks></remarks>
        Public Property label() As String
                Get
                        Return pLabel
                End Get
                Set(ByVal value As String)
                        pLabel = value
                End Set
        End Property
        ''' <summary>
        ''' Indica si el campo es editable o no
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property enabled() As Boolean
                Get
                        ' An unset flag reads as True, so scripts cannot tell unset from
                        ' explicitly true here. The raw state is in __Escritura.
                        Return IIf(pEscritura < 0, True, pEscritura > 0)
                End Get
                Set(ByVal value As Boolean)
                        pEscritura = IIf(value, 1, 0)
                End Set
        End Property
        ''' <summary>
        ''' Raw tri-state value, letting consumers tell a script that never set the flag
        ''' apart from one that set it to True.
        ''' </summary>
        Public ReadOnly Property __Escritura() As Integer
                Get
                        Return pEscritura
                End Get
        End Property

        ''' <summary>
        ''' Establece el foco del cursor en el campo
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property focus() As Boolean
                Get
                        ' Unset reads as True, like the other flags; __foco keeps the raw
                        ' state.
                        Return IIf(pFoco < 0, True, pFoco > 0)
                End Get
                Set(ByVal value As Boolean)
                        pFoco = IIf(value, 1, 0)
                End Set
        End Property

        Public ReadOnly Property __foco() As Integer
                Get
                        Return pFoco
                End Get
        End Property

        ''' <summary>
        ''' Indica si el campo es visible o no
        ''' </summary>
        ''' <remarks>Al poner visible a false el campo no se visualiza pero lo que tenga seguira yendo al servidor 
        ''' simplemente no podra verse</remarks>
        ''' <value></value>
        Public Property visible() As Boolean
                Get
                        ' Unset reads as True; __Visible keeps the raw state.
                        Return IIf(pVisible < 0, True, pVisible > 0)
                End Get
                Set(ByVal value As Boolean)
                        pVisible = IIf(value, 1, 0)
                End Set
        End Property

        Public ReadOnly Property __Visible() As Integer
                Get
                        Return pVisible
                End Get
        End Property
        ''' <summary>
        ''' Permite mostrar una alerta asociada al campo, debe combinarse con alertLevel
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property alert() As String
                Get
                        Return pMensaje
                End Get
                Set(ByVal value As String)
                        pMensaje = value
                End Set
        End Property
        Public Property cssClass() As String
                Get
                        Return pCssClass
                End Get
                Set(ByVal value As String)
                        pCssClass = value
                End Set
        End Property

        ''' <summary>
        ''' Indica si el campo se considera necesario 
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property required() As Boolean
                Get
                        ' Unset reads as True even though the field may not be required;
                        ' __Obligatorio keeps the raw state.
                        Return IIf(pObligatorio < 0, True, pObligatorio > 0)
                End Get
                Set(ByVal value As Boolean)
                        pObligatorio = IIf(value, 1, 0)
                End Set
        End Property

        Public ReadOnly Property __Obligatorio() As Integer
                Get
                        Return pObligatorio
                End Get
        End Property
        ''' <summary>
        ''' Establece el nivel de error de un campo 0-Ningun error 1-Advertencia 2-Error 3-Error critico
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property alertLevel() As Integer
                Get
                        ' The read is clamped to 0..3 but the stored value is not. Unset
                        ' -1 reads 0, and 7 reads 3.
                        Return IIf(pNivelError < 0, 0, IIf(pNivelError > 3, 3, pNivelError))
                End Get
                Set(ByVal value As Integer)
                        ' Stored unclamped, so negative values read back as 0.
                        pNivelError = value
                End Set
        End Property
        ''' <summary>
        ''' Establece el nivel de error de un campo 0-Ningun error 1-Advertencia 2-Error 3-Error critico Sustituido por nivelError
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property nivelError() As Integer
                Get
                        Return alertLevel
                End Get
                Set(ByVal value As Integer)
                        alertLevel = value
                End Set
        End Property

        ''' <summary>
        ''' Indica si el campo se considera necesario Sustituido por required
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property obligatorio() As Boolean
                Get
                        Return required()
                End Get
                Set(ByVal value As Boolean)
                        required = value
                End Set
        End Property
        ''' <summary>
        ''' Permite mostrar una alerta asociada al campo, debe combinarse con alertLevel Sustituido por required
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property mensaje() As String
                Get
                        Return alert
                End Get
                Set(ByVal value As String)
                        alert = value
                End Set
        End Property

        ''' <summary>
        ''' Establece el foco del cursor en el campo
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property foco() As Boolean
                Get
                        Return focus()
                End Get
                Set(ByVal value As Boolean)
                        focus = value
                End Set
        End Property


        ''' <summary>
        ''' Indica si el campo es editable o no
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property escritura() As Boolean
                Get
                        Return enabled()
                End Get
                Set(ByVal value As Boolean)
                        enabled = value
                End Set
        End Property

        ''' <summary>
        ''' Representa el valor del campo, puede alterar el valor original que tiene el campo Sustituido por value
        ''' </summary>
        ''' <value>Valor que se desea poner al campo</value>
        ''' <remarks></remarks>
        Public Property valor() As Object
                Get
                        Return value()
                End Get
                Set(ByVal value As Object)
                        Me.value = value
                End Set
        End Property
End Class
