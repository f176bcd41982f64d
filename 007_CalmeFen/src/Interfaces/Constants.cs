/*
 * Result labels and the enums used across the interface layer for actions, data types, filter
 * operators, permissions, fiscal documents and database engines. Several enums give more than one
 * name to the same value, so alternative spellings parse to one member. Three enums are written to
 * JSON as short EnumMember codes through Newtonsoft's StringEnumConverter. Every member has an
 * explicit number, so reordering lines changes no value, but editing a number does.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace CalmeFen.Interfaces {
    #region Enums

    /// <summary>
    /// Result labels are plain strings, so a check with ordinary string equality is case-sensitive
    /// and must match the accented spelling of K_RESULTADO_VALIDATION exactly.
    /// </summary>
    public static class Constants {
        public const string K_RESULTADO_OK = "Ok";
        public const string K_RESULTADO_EJECUTANDO = "Ejecutando...";
        public const string K_RESULTADO_ERROR = "Error";
        public const string K_RESULTADO_DEADLOCK = "Deadlock";
        public const string K_RESULTADO_VALIDATION = "Validación";
        public const string K_RESULTADO_REEJECUTADO = "Reejecutado";
        public const string K_RESULTADO_REEJECUTANDO = "Reejecutando";
        public const string K_RESULTADO_PENDIENTE = "Pendiente";
        public const string K_RESULTADO_ENCOLADO = "Encolado";
        public const string K_RESULTADO_CANCEL = "Cancelado";
    }

    /// <summary>
    /// Members run from 0 to 43 with no gaps, so None is the value of an unset field.
    /// </summary>
    public enum EnumAccion {
        None = 0,
        Eliminar = 1,
        Modificar = 2,
        Nuevo = 3,
        Editar = 4,
        Visualizar = 5,
        Confirmar = 6,
        ConfirmarVarias = 7,
        Firmar = 8,
        Rechazar = 9,
        Formulario = 10,
        PDF = 11,
        Subir = 12,
        Bajar = 13,
        GenerarTablas = 14,
        DeshacerGenerarTablas = 15,
        EditarFormula = 16,
        EditarClaveForanea = 17,
        EditarDependencia = 18,
        ActivarSeguridad = 19,
        DesactivarSeguridad = 20,
        VerLogEvento = 21,
        DispararEvento = 22,
        AgregarLiteralAtributo = 23,
        HacerAtributoEditable = 24,
        HacerAtributoNoEditable = 25,
        EditarFormulaArchivo = 26,
        ActivarAlarma = 27,
        DesactivarAlarma = 28,
        Suscribir = 29,
        Desuscribir = 30,
        DispararAlarma = 31,
        Actualizar = 32,
        Imprimir = 33,
        VerHojaDeRuta = 34,
        Custom1 = 35,
        Custom2 = 36,
        Custom3 = 37,
        Custom4 = 38,
        Custom5 = 39,
        Custom6 = 40,
        ExportarAExcel = 41,
        Agregar = 42,
        ImportarDesdeExcel = 43
    };

    public enum EnumChildType {
        Form = 0,
        Grid = 1,
        Select = 2
    }

    /// <summary>
    /// No member has the value 1, so casting 1 gives an unnamed value for which Enum.IsDefined
    /// returns false. The later names are aliases: Enum.Parse of "MONOTRIBUTO" or "M" yields 3
    /// (RS). ToString on a value shared by several names may return any of them, so compare values,
    /// not text.
    /// </summary>
    public enum EnumCondicionIVA {
        CF = 0,
        RI = 2,
        RS = 3,
        EX = 4,
        RNI=5,
        // Spellings the drivers and the POS use for the same conditions.
        Consumidor = CF, ConsumidorFinal = CF, CONSUMIDOR_FINAL = CF, SIN_DEFINIR = CF,
        Responsable_Inscripto = RI,
        M = RS, ResponsableMonotributo = RS, Responsable_Monotributo = RS, MONOTRIBUTO = RS,
        Exento = EX,
        No_Responsable = RNI, NO_CATEGORIZADO = RNI
    }

    /// <summary>
    /// ExecuteNow is 0, so an unset field of this type means executing now.
    /// </summary>
    public enum EnumEventExecutionBehaviour {
        ExecuteNow = 0,
        QueueAsPendingOnTransaction = 1
    }

    /// <summary>
    /// Codes 1 to 65 are each used once, and default(EnumExceptionCode) is 0, which has no name.
    /// ValidationException takes one of these codes in a constructor.
    /// </summary>
    public enum EnumExceptionCode {
        DuplicatedEntityName = 1, UnspecifiedError = 2, MissingPrefix=3, EntityWithoutAttributes=4,ExpressionToVENT=5,
        VFDependencyLevelExceded=6,InstanceAttributeWithoutEntity=7,ChildEntityWithoutEntityName = 8,
        ChildEntityWithoutAttributeName=9,ViewNotDefined=10,AttributeWithoutType=11,EntityWithoutModuleName=12,DependentAttributeWithoutRelationEntity=13,
        AttributeWithMandatoryStateAndEntityWithoutWorkflow=14,MandatoryStateDoesntBelongsToEntity=15,
        MaxReportSizeExceeded = 16,ReportError=17,PosibleSaveCurrentLoop = 18,
        AttributeGroupWithoutAttributes=19,InvalidEntity=20, OutdatedEntity=21,
        ExpressionKey = 22,
        ExpressionMandatory = 23,
        SeparatorExpression = 24,
        LargeTypeKey = 25,
        MaxAttributesHeaderExceeded = 26,
        SeparatorMandatory = 27,
        SeparatorKey = 28,
        SeparatorAtHeader = 29,
        DuplicatedChildEntityName = 30,
        ReportWithoutDefinition = 31,
        InvalidYScriptEvent = 32, EmptyYScript =33,
        EventStateDoesntBelongsToEntity=34,
        ValidationStateDoesntBelongsToEntity=35,
        EventWithStateOnEntityWithoutWorkflow=36,
        ValidationOnEntityWithoutWorkflow=37,
        InvalidValidation=38,
        InvalidEditableExpression = 39,
        InvalidFKFilter=40,
        ChildEntityNotFound = 41,
        ModuleNotFound = 42,
        FKEntityNotFound = 43,
        DuplicatedEventName = 44,
        DefaultValueNotFoundOnFkEntity = 45,
        InvalidDefaultValue = 46,
        BadCapitalizationCategories = 47,
        DuplicatedAttributeGroup = 48,
        DuplicatedAttributeName = 49,
        TransitionRoleNotFound=50,
        BuildingErrorMovingData=51,
        BuildingErrorCreatingFK=52,
        BuildingErrorCreatingVF=53,
        BuildingErrorCreatingView = 54,
        ReportNotFoundAtEntity = 55,
        TooManyRowsInCombo = 56,
        ReportToSlow = 57,
        ParameterNotFound = 58,
        StateNameToLarge = 59,
        VFToSlow = 60,
        YScriptToSlow=61,
        YScriptValidationEvent=62,
        GenericYScriptEventError=63,
        FunctionsException=64,
        TooComplexEntity=65,
    }

    /// <summary>
    /// Cursor is -1 and value 10 is skipped, so casting 10 yields an unnamed value. The numbers
    /// from 11 run without further gaps up to Button = 31.
    /// </summary>
    public enum EnumIdTipoDato {
        Cursor = -1,//Para los tipos lista que en realidad son cursores y solo puede haber en el resultado de los SP.
        NumeroEntero = 1,
        Descripcion = 2,
        Dia = 3,
        Logico = 4,
        DescripcionLarga = 5,
        ArchivoLarge = 6,
        TextoEnriquecido = 7,
        Link = 8,
        Usuario = 9,
        NumeroDecimal = 11,
        Moneda = 12,
        Separador = 13,
        UsuarioTW = 14,
        UsuarioFB = 15,
        Mes = 16,
        Hora = 17,
        DiaHora = 18,
        Mail = 19,
        Perfil = 20,
        UsuarioRA = 21,
        Color = 22,
        ArchivoMedium = 23,
        ArchivoSmall = 24,
        Instancia = 25,
        NumeroEnteroCorto = 26,
        Phone = 27,
        Imagen = 28,
        Info = 29,
        DescripcionMedia=30,
        Button = 31
    };

    /// <summary>
    /// Each value is the character code of its letter, for example Undefined = 'N' = 78. The
    /// converter reads and writes the EnumMember text "N" rather than the number, so JSON holds
    /// one-letter strings.
    /// </summary>
    [JsonConverterAttribute(typeof(StringEnumConverter))]
    public enum EnumInheritStatus {
        [EnumMember(Value = "N")] Undefined = 'N',
        [EnumMember(Value = "I")] Inherited = 'I',
        [EnumMember(Value = "C")] Customized = 'C',
    }

    /// <summary>
    /// Same scheme as EnumInheritStatus: Masculino is 'M' = 77 as a number but travels in JSON as
    /// "M".
    /// </summary>
    [JsonConverterAttribute(typeof(StringEnumConverter))]
    public enum Genero {
        [EnumMember(Value = "M")] Masculino = 'M',
        [EnumMember(Value = "F")] Femenino = 'F',
    }

    /// <summary>
    /// Unlike the two enums above, the numbers here are 0 to 2 and unrelated to the letters. JSON
    /// carries "C", "S" or "E", while a cast to int gives 0 for Combobox.
    /// </summary>
    [JsonConverterAttribute(typeof(StringEnumConverter))]
    public enum EnumModoSearch {
        [EnumMember(Value = "C")] Combobox = 0,
        [EnumMember(Value = "S")] SearchSubcadena = 1,
        [EnumMember(Value = "E")] SearchExacto = 2
    }

    /// <summary>
    /// Numbering starts at 1, so default(EnumOperador) is 0 and matches no operator. Values 1 to 21
    /// are contiguous.
    /// </summary>
    public enum EnumOperador {
        /// <summary>
        /// Igual
        /// </summary>
        Igual = 1,
        /// <summary>
        /// Desigual
        /// </summary>
        Desigual = 2,
        /// <summary>
        /// Mayor
        /// </summary>
        Mayor = 3,
        /// <summary>
        /// Mayor o igual
        /// </summary>
        MayorOIgual = 4,
        /// <summary>
        /// Menor
        /// </summary>
        Menor = 5,
        /// <summary>
        /// Menor o igual
        /// </summary>
        MenorOIgual = 6,
        /// <summary>
        /// Comienza
        /// </summary>
        Comienza = 7,
        /// <summary>
        /// Termina
        /// </summary>
        Termina = 8,
        /// <summary>
        /// Contiene
        /// </summary>
        Contiene = 9,
        /// <summary>
        /// Es vacío
        /// </summary>
        EsVacio = 10,
        /// <summary>
        /// No es vacío
        /// </summary>
        NoEsVacio = 11,
        /// <summary>
        /// Es verdadero
        /// </summary>
        EsVerdadero = 12,
        /// <summary>
        /// Es falso
        /// </summary>
        EsFalso = 13,
        /// <summary>
        /// No comienza
        /// </summary>
        NoComienza = 14,
        /// <summary>
        /// Comparar contra la fecha actual
        /// </summary>
        FechaActual = 15,
        /// <summary>
        /// El valor está antes de hoy
        /// </summary>
        AnteriorAHoy = 16,
        /// <summary>
        /// El valor está despues de hoy
        /// </summary>
        PosteriorAHoy = 17,
        /// <summary>
        /// El mes del valor es el mes en curso
        /// </summary>
        MesEnCurso = 18,
        /// <summary>
        /// No contiene
        /// </summary>
        NoContiene = 19,
        /// <summary>
        /// Condicion AdHoc
        /// </summary>
        CondicionAdHoc = 20,
        /// <summary>
        /// No termina
        /// </summary>
        NoTermina = 21,
        /// <summary>
        /// ADHOC shares 20 with CondicionAdHoc, so either name parses to the same operator and
        /// ToString may return either.
        /// </summary>
        ADHOC = CondicionAdHoc
    }

    /// <summary>
    /// Numeric order follows the names, with Ok = 0 below DebtStatus1 to DebtStatus3, so an unset
    /// field reads as Ok.
    /// </summary>
    public enum EnumPaymentStatus {
        /// <summary>
        /// OK
        /// </summary>
        Ok = 0,
        /// <summary>
        /// Deuda Status 1
        /// </summary>
        DebtStatus1 = 1,
        /// <summary>
        /// Deuda Status 2
        /// </summary>
        DebtStatus2 = 2,
        /// <summary>
        /// Deuda Status 3
        /// </summary>
        DebtStatus3 = 3,

    }

    /// <summary>
    /// Numbering starts at 1, so an uninitialized EnumPermiso holds 0, which is not
    /// IndefinidoOSinPermiso.
    /// </summary>
    public enum EnumPermiso {
        IndefinidoOSinPermiso = 1, SoloLectura = 2, ControlTotal = 3, Personalizado = 4, UsuarioLogueado=5
    }

    /// <summary>
    /// Values are character codes, for example Cols = 'C' = 67 and Color = 'O' = 79. Unlike
    /// EnumInheritStatus, this type has no converter attribute and no EnumMember strings.
    /// </summary>
    public enum EnumPivotModes {
        None = 'N', Cols = 'C', Rows = 'R', Data = 'D', Color='O'
    }

    public enum EnumReportFormat {
        PDF = 0, Excel = 1, HTML = 2
    }

    /// <summary>
    /// NoExportExcel is -1, below Basic = 0, so an ordering comparison of levels ranks it lowest.
    /// </summary>
    public enum EnumSecurityLevel {
        NoExportExcel=-1, Basic=0, CustomerSupport=1, Admin=2
    }

    /// <summary>
    /// The numbers are not sequential and none is 0, so a default value matches no document type.
    /// </summary>
    public enum EnumTipoDocumento {
        CUIT = 80, CUIL = 86, DNI = 96, Pasaporte = 94, CUIT_Extranjero = 91
    }

    /// <summary>
    /// Values are explicit and scattered (1, 2, 3, 6, 8, 81 and up), so the next member cannot be
    /// found by adding one. The alias lines give several spellings to one value, so Enum.Parse of
    /// "NCB" or "NC" returns 8.
    /// </summary>
    public enum EnumTipoFactura {
        FacturaA = 1, NotaDebitoA = 2, NotaCreditoA = 3, NotaCreditoB = 8, FacturaB = 6,
        TiqueFacturaA = 81,
        TiqueFacturaB = 82,
        TiqueNotaDeCreditoA = 112,
        TiqueNotaDeCreditoB = 113,
        Indefinido = 999,
        FacturaA_FCE = 201,
        NotaDebitoA_FCE = 202,
        NotaCreditoA_FCE = 203,
        FacturaB_FCE = 206,
        NotaDebitoB_FCE = 207,
        NotaCreditoB_FCE = 208,
        // Spellings the drivers and the POS use for the same documents.
        Factura_A = FacturaA, Factura_B = FacturaB,
        NC_A = NotaCreditoA, NCA = NotaCreditoA, NotaCredito_A = NotaCreditoA, NOTA_CREDITO_A = NotaCreditoA,
        NC = NotaCreditoB, NCB = NotaCreditoB, NotaCredito_B = NotaCreditoB, NOTA_CREDITO_B = NotaCreditoB,
        Tique_Factura_A = TiqueFacturaA, TICKET_FACTURA_A = TiqueFacturaA, TicketLetraA = TiqueFacturaA,
        Tique_Factura_B = TiqueFacturaB, TICKET_FACTURA_B = TiqueFacturaB, TicketLetraB = TiqueFacturaB,
        NotaCredito_Reembolso_A = TiqueNotaDeCreditoA, TICKET_NOTA_CREDITO_A = TiqueNotaDeCreditoA,
        NotaCredito_Reembolso_B = TiqueNotaDeCreditoB, TICKET_NOTA_CREDITO_B = TiqueNotaDeCreditoB,
        NE = Indefinido,
        // Non-fiscal documents: the vale a favor, the X report and the change slip.
        VALE = 990,
        X = 991,
        /// <summary>
        /// Cambio and SIN_DEFINIR are aliases of 992. SIN_DEFINIR here is unlike
        /// EnumCondicionIVA.SIN_DEFINIR, which is 0, so the same text parses to unrelated values
        /// depending on the target enum.
        /// </summary>
        VUELTO = 992, Cambio = VUELTO, SIN_DEFINIR = VUELTO
    }

    public enum EnumTipoSalida {
        Normal = 0,
        Excel = 1,
        Formulario = 2,
    }

    /// <summary>
    /// Value 4 is skipped, so casting 4 yields an unnamed chart type.
    /// </summary>
    public enum TipoGrafico {
        Ninguno=0, Lineas=1, Barras=2, Circulares=3, DiagramasDeVenn=5, DePuntos=6, DeRadar=7, Dona=8
    }

    /// <summary>
    /// Values are explicit and out of declaration order. Cantidad is 100, the string and date
    /// variants of Maximo and Minimo are 11, 12, 21 and 22, and the date parts run from 23 to 27.
    /// Code must use the names rather than arithmetic on the numbers.
    /// </summary>
    public enum TipoOperacion {
        Ninguna = 0, Cantidad = 100, Suma = 1, Promedio = 2, Maximo = 3, Minimo = 4, MaximoStr = 11, MinimoStr = 12, MaximoFec=21, MinimoFec = 22, Mes=23,Año=24, Dia=25, Semana = 26, Hora=27
    }

    public enum TipoVista {
        Table = 0, Chart = 1, Scheduler = 2
    }

    /// <summary>
    /// This type declares no JsonConverter attribute, so the EnumMember texts apply only where a
    /// serializer honors them. SqlServer, SQLSERVER and MsSql all equal SQLServer (1), so parsing
    /// any of them gives the same engine. Oracle = 2 has no EnumMember.
    /// </summary>
    public enum DbEngine {
        [EnumMember(Value = "SQLite")]
        SQLite=0,

        [EnumMember(Value = "SQLServer")]
        SQLServer=1,

        SqlServer = SQLServer, SQLSERVER = SQLServer, MsSql = SQLServer,

        Oracle = 2
    }

    #endregion Enums

}
