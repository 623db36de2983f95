''' <summary>
''' Option keys of the OPCIONES table. They are upper case because cSysOpciones uppercases keys
''' before lookup.
''' </summary>
Public Class cClavesSysOpciones

    ''' <summary>
    ''' (OBSOLETA TRAS M E C) URL donde está publicado el servicio web de EXCELGEN
    ''' </summary>
    ''' <remarks></remarks>
    Public Const EXCELGEN_URL As String = "EXCELGEN_URL"



    ''' <summary>
    ''' ( ? ) Timeout en milisegundos en las comunicacion con excelgen
    ''' </summary>
    ''' <remarks></remarks>
    Public Const EXCELGEN_TIMEOUT As String = "EXCELGEN_TIMEOUT"

    ''' <summary>
    ''' Nested classes group keys per feature and are referenced through the outer class, for
    ''' example cClavesSysOpciones.cClavesParaIntegracionConLDAP.LDAPPLAN_TRAZA.
    ''' </summary>
    Public Class cClavesUFDocumentum

        Public Const UFDOCUMENTUM_URLJSP_ALTA As String = "UFDOCUMENTUM_URLJSP_ALTA"
        Public Const UFDOCUMENTUM_URLJSP_VER As String = "UFDOCUMENTUM_URLJSP_VER"
        Public Const UFDOCUMENTUM_URLJSP_BORRAR As String = "UFDOCUMENTUM_URLJSP_BORRAR"
        Public Const UFDOCUMENTUM_ID As String = "UFDOCUMENTUM_ID"
        Public Const UFDOCUMENTUM_EXT As String = "UFDOCUMENTUM_EXT"
        Public Const UFDOCUMENTUM_VALIDEXT As String = "UFDOCUMENTUM_VALIDEXT"
    Public Const UFDOCUMENTUM_LOCALFTP As String = "UFDOCUMENTUM_LOCALFTP"
    Public Const UFDOCUMENTUM_PARAMFTPROOT As String = "UFDOCUMENTUM_PARAMFTPROOT"

    End Class

    Public Class cClavesParaParamAlmacenajeFicheros
        Public Const CONFIG_FILE_STORAGE_RUTA As String = "CONFIG_FILE_STORAGE_RUTA"
        Public Const CONFIG_FILE_STORAGE_RUTA_CRED As String = "CONFIG_FILE_STORAGE_RUTA_CRED"
        Public Const CONFIG_FILE_STORAGE_URL As String = "CONFIG_FILE_STORAGE_URL"

    End Class

    Public Class cClavesParaIntegracionConLDAP
        Public Const LDAPPLAN_CONEXION As String = "LDAPPLAN_CONEXION"
        Public Const LDAPPLAN_FORMULARIO_BUSQUEDA As String = "LDAPPLAN_FORMULARIO_BUSQUEDA"
        Public Const LDAPPLAN_LIMITE_RESULTADOS As String = "LDAPPLAN_LIMITE_RESULTADOS"
        ''' <summary>
        ''' The _defvalue constants hold values, not option keys, so they must not be passed to
        ''' GetOpcion.
        ''' </summary>
        Public Const LDAPPLAN_LIMITE_RESULTADOS_defvalue As Integer = 100
        Public Const LDAPPLAN_LISTA_PROPIEDADES As String = "LDAPPLAN_LISTA_PROPIEDADES"
        Public Const LDAPPLAN_PROPIEDAD_CLAVE As String = "LDAPPLAN_PROPIEDAD_CLAVE"
        ''' <summary>
        ''' This is an LDAP attribute name, not an option key.
        ''' </summary>
        Public Const LDAPPLAN_PROPIEDAD_CLAVE_defvalue As String = "sAmAccountName"

        ''' <summary>
        ''' (ID_OPCIONCOMBO) ID del combo de la 'grid' de usuarios que trae
        ''' en canal= el valor a usar en "VALUES ~SQL" (desacoplar código de BD!)
        ''' </summary>
        ''' <remarks>'</remarks>
        Public Const LDAPPLAN_SQL_PARA_BUSQUEDA As String = "LDAPPLAN_SQL_PARA_BUSQUEDA"
        Public Const LDAPPLAN_ACCION_ALTAUSUARIO As String = "LDAPPLAN_ACCION_ALTAUSUARIO"




        'Traza de la integración LDAP
        Public Const LDAPPLAN_TRAZA As String = "LDAPPLAN_TRAZA"
    End Class

End Class
