/*
 * Holds the plain shared types the rest of the program passes around: error and result records, id
 * or name and title pairs, column descriptions, a data holder for lists, login and context
 * records, the DataType catalog with its lookups, and the string keys for stored parameters.
 * DataType builds its whole catalog once in a static initializer and hands out the same instances
 * on every lookup, so a settable property changed on one is seen by every caller.
 * GetFromSystemType fills a second cache lazily under a lock, while ListaDatos holds one of three
 * data shapes and exposes it through Datos.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using CalmeFen.Utils.Excepciones;

namespace CalmeFen.Interfaces
{
    /// <summary>
    /// Error record: a code, a message and up to two free text arguments, formatted together by
    /// ToString.
    /// </summary>
    public class Error
    {
        public EnumExceptionCode exceptionCode { get; set; }
        public string msg { get; set; }
        public string arg1 { get; set; }
        public string arg2 { get; set; }

        public Error()
        {
        }

        /// <summary>
        /// Maps any exception to UnspecifiedError, with its Message as msg and its Source as arg1,
        /// while arg2 stays null; a null ex throws NullReferenceException when Message is read.
        /// </summary>
        public Error(Exception ex) : this(EnumExceptionCode.UnspecifiedError, ex.Message, ex.Source)
        {
        }

        public Error(EnumExceptionCode exceptionCode, string msg, string arg1, string arg2 = null)
        {
            this.exceptionCode = exceptionCode;
            this.arg1 = arg1;
            this.arg2 = arg2;
            this.msg = msg;
        }

        public override string ToString()
        {
            // Nulls concatenate as empty text: code UnspecifiedError, msg "Timeout", arg1 "Db" and
            // arg2 null give "Error #9: Timeout(Db )".
            return "Error #" + ((int)exceptionCode) + ": " + msg + "(" + arg1 + " " + arg2 + ")";
        }
    }
    public class IdTitle
    {
        public IdTitle(long id, string title)
        {
            this.id = id;
            this.title = title;
        }

        public long id { get; set; }
        public string title { get; set; }
    }

    public class Column : IColumn
    {
        /// <summary>
        /// Copies the IColumn values one by one; encrypted is not assigned here, so a copy starts
        /// with false.
        /// </summary>
        public Column(IColumn cr)
        {
            title = cr.title;
            field = cr.field;
            dataType = cr.dataType;
            Sentido = cr.Sentido;
            OrdenColumna = cr.OrdenColumna;
            OrdenLista = cr.OrdenLista;
            TipoOperacion = cr.TipoOperacion;
            PivotMode = cr.PivotMode;
        }

        public Column()
        {
        }

        public string title { get; set; }

        public string field { get; set; }

        public EnumIdTipoDato dataType { get; set; }

        public string Sentido { get; set; }

        public int OrdenColumna { get; set; }

        public int? OrdenLista { get; set; }

        public TipoOperacion TipoOperacion { get; set; }

        public EnumPivotModes PivotMode { get; set; }

        public bool encrypted { get; set; }
    }
    /// <summary>
    /// Para representar un conjunto de datos a ser mostrado como una lista
    /// </summary>
    public class ListaDatos
    {
        /// <summary>
        /// Los datos de la lista
        /// </summary>
        public object Datos
        {
            // Returns whichever shape is set, checking the DataTable first, then the DataView,
            // then the collection, and null when none is set.
            get
            {
                if (m_oDataTable != null)
                    return m_oDataTable;
                else if (m_oDataview != null)
                    return m_oDataview;
                return m_oCollection;
            }
            // Classifies the value by trying DataTable, then DataView, then ICollection; DataView
            // must come before ICollection because a DataView is itself an ICollection. Only the
            // fields reached are overwritten, and TotalDeRegistros is not recomputed, so it keeps
            // the count set by the constructor.
            set
            {
                m_oDataTable = value as DataTable;
                if (m_oDataTable == null)
                {
                    m_oDataview = value as DataView;
                    if (m_oDataview == null)
                        m_oCollection = value as ICollection;
                }
            }
        }

        /// <summary>
        /// La cantidad total de registros (no necesariamente es la cant de registros en el datatable, dependiendo
        /// esta propiedad se refiere a la cantidad total de registros de la consulta, el datatable podría tener solo
        /// una páginas de la consulta
        /// </summary>
        public int TotalDeRegistros
        {
            get { return m_intTotalDeRegistros; }
        }

        /// <summary>
        /// En el caso de páginación, indica la página actual
        /// </summary>
        public int PaginaActual
        {
            get { return m_intPaginaActual; }
        }

        /// <summary>
        /// Lista de columnas
        /// </summary>
        public IEnumerable<IColumn> Columnas
        {
            get { return m_oColumnas; }
            set { m_oColumnas = value; }
        }

        /// <summary>
        /// Crear un datatable
        /// </summary>
        public ListaDatos(DataTable oDatatable, IEnumerable<IColumn> oColumnas = null)
        {
            // The total is the table's row count, and a null table leaves it 0; missing columns
            // become an empty list, whereas the DataView and collection constructors keep null.
            m_oDataTable = oDatatable;
            if (oColumnas != null)
                m_oColumnas = oColumnas;
            else
                m_oColumnas = new List<IColumn>();
            if (oDatatable != null)
                m_intTotalDeRegistros = oDatatable.Rows.Count;
        }

        /// <summary>
        /// Crear un dataview
        /// </summary>
        public ListaDatos(DataView oDataview, IEnumerable<IColumn> oColumnas)
        {
            // The total is the view's Count, that is, the rows visible through its filters;
            // columns are stored as given, even when null.
            m_oDataview = oDataview;
            m_oColumnas = oColumnas;
            if (m_oDataview != null)
                m_intTotalDeRegistros = m_oDataview.Count;
        }

        /// <summary>
        /// Crear la lista a partir de una collection que puede ser lista o colección de objecto
        /// único de OA
        /// </summary>
        public ListaDatos(ICollection oCol, IEnumerable<IColumn> oColumnas = null)
        {
            // The total is the collection's Count; columns may stay null here.
            m_oCollection = oCol;
            m_oColumnas = oColumnas;
            if (m_oCollection != null)
                m_intTotalDeRegistros = m_oCollection.Count;
        }

        /// <summary>
        /// Crear la lista con paginación
        /// </summary>
        public ListaDatos(DataTable oDatatable, int intTotalDeRegistros, int intPaginaActual, IEnumerable<IColumn> oColumnas)
        {
            // For one page of a larger query, the total and page come from the caller and not from
            // the table, so a page 3 of a 250-row query reports 250 and 3; the other constructors
            // leave PaginaActual at 0.
            m_oDataTable = oDatatable;
            m_intTotalDeRegistros = intTotalDeRegistros;
            m_intPaginaActual = intPaginaActual;
            m_oColumnas = oColumnas;
        }

        /// <summary>
        /// Datos
        /// </summary>
        private DataTable m_oDataTable;

        /// <summary>
        /// Total de registros
        /// </summary>
        private int m_intTotalDeRegistros;

        /// <summary>
        /// Página actual
        /// </summary>
        private int m_intPaginaActual;

        /// <summary>
        /// Columnas
        /// </summary>
        private IEnumerable<IColumn> m_oColumnas;

        /// <summary>
        /// Dataview
        /// </summary>
        private DataView m_oDataview;

        /// <summary>
        /// Coleccion
        /// </summary>
        private ICollection m_oCollection;

        public bool ContainsColumn(string columnName)
        {
            // Works only when the data is a DataTable; when built from a DataView or a collection,
            // m_oDataTable is null and this throws NullReferenceException.
            return m_oDataTable.Columns.Contains(columnName);
        }
    }

    public class LoginInformation
    {
        public string schemaName { get; set; }
        public long userId { get; set; }
        public string userName { get; set; }
        public bool offLineLogin { get; set; }
        public string host { get; set; }

        public LoginInformation()
        {
        }
    }

    public class NameTitle
    {
        public NameTitle(string name, string title)
        {
            this.name = name;
            this.title = title;
        }

        public string name { get; set; }
        public string title { get; set; }
    }
    /// <summary>
    /// Ties a repository to an instance through public fields; RepoInstanceBag stores these per
    /// key.
    /// </summary>
    public class PairRepoInstance
    {
        public PairRepoInstance(IRepository repo, IInstance newInstance)
        {
            this.repo = repo;
            this.instance = newInstance;
        }
        public IRepository repo;
        public IInstance instance;
    }
    /// <summary>
    /// Outcome record with an ok flag, error texts and a log; errors starts null until a caller
    /// sets it.
    /// </summary>
    public class Result
    {
        public IEnumerable<string> errors { get; set; }
        public bool ok { get; set; }
        public string log { get; set; }

        public Result()
        {
        }

    }
    public class SimpleContext : IContext
    {
        /// <summary>
        /// aux starts as an empty dictionary so callers can add entries without a null check; all
        /// other members keep their defaults.
        /// </summary>
        public SimpleContext()
        {
            aux = new Dictionary<string, object>();
        }
        public string login { get; set; }

        public long userId { get; set; }

        public string schemaName { get; set; }

        public long schemaId { get; set; }

        public int minLogLevelOutput { get; set; }

        public string operationId { get; set; }

        public Dictionary<string, object> aux { get; set; }
        public string schemaDatabaseName { get; set; }

        public void IncrementSchemaVersion()
        {
            // Always throws NotSupportedException, so code given this context must not call it.
            throw new NotSupportedException();
        }
        public string MapPath(string p)
        {
            // Joins the temp folder and p by plain concatenation; because GetTempPath ends with a
            // separator, the result holds a doubled one, for example "/tmp/" + "/" + "a.txt" gives
            // "/tmp//a.txt".
            return Path.GetTempPath() + "/" + p;
        }
    }
    #region DataType
    /// <summary>
    /// Catalog entry for one data type: its code, display name, database type and size, .NET type,
    /// SqlDbType, two samples and two further type names. Instances come only from GetAll through
    /// the private constructor; callers reach them with Obtener, ObtenerDesdeCodigo or
    /// GetFromSystemType.
    /// </summary>
    public class DataType
    {
        /// <summary>
        /// Filled once when the class is first used; static initializers run in textual order, so
        /// the catalog is ready before any lookup.
        /// </summary>
        private static Dictionary<EnumIdTipoDato, DataType> s_todos = GetAll();
        /// <summary>
        /// This cache is shared across threads and is read and written under a lock on itself.
        /// </summary>
        private static Dictionary<Type, DataType> m_typeToSystemType = new Dictionary<Type, DataType>();
        private EnumIdTipoDato m_id;
        private string m_strCodigo;
        private string m_strNombre;
        private string m_strTipoDatoDB;
        private string m_strEjemplo;
        private int m_tamaño;
        private Type m_type;
        private SqlDbType m_dbType;
        /// <summary>
        /// Nombre del tipo para los objetos en la DB
        /// </summary>
        public string NombreBD
        {
            // Appends the size in parentheses when it is non-zero and shows K_SIZEMAX as MAX:
            // Descripcion gives "VARCHAR (100)", DescripcionLarga gives "VARCHAR (MAX)" and
            // NumeroEntero gives just "int".
            get
            {
                if (Tamaño != 0)
                {
                    if (Tamaño == K_SIZEMAX)
                        return m_strTipoDatoDB + " (MAX)";
                    else
                        return m_strTipoDatoDB + " (" + Convert.ToString(Tamaño) + ")";
                }
                return m_strTipoDatoDB;
            }
            set
            {
                // Replaces only the base name, and the size suffix is still added on read, so
                // setting "NVARCHAR" on Descripcion reads back "NVARCHAR (100)".
                m_strTipoDatoDB = value;
            }
        }
        /// <summary>
        /// Ejemplo de como aparece en la DB
        /// </summary>
        public string Ejemplo
        {
            get { return m_strEjemplo; }
            set { m_strEjemplo = value; }
        }
        /// <summary>
        /// Identificador
        /// </summary>
        public EnumIdTipoDato id
        {
            get { return m_id; }
        }

        /// <summary>
        /// Read by NullableSymbolIfApply; for example, it is true for NumeroEntero and Dia and
        /// false for Descripcion.
        /// </summary>
        public bool ApplyNulableSymbol { get; set; }

        /// <summary>
        /// Nombre
        /// </summary>
        public string Nombre
        {
            get { return m_strNombre; }
        }
        public string Codigo
        {
            get { return m_strCodigo; }
        }
        /// <summary>
        /// Tamaño
        /// </summary>
        public int Tamaño
        {
            get { return m_tamaño; }
        }
        /// <summary>
        /// Nombre
        /// </summary>
        public TypeCode SystemType
        {
            // Type.GetTypeCode returns TypeCode.Empty for a null type, which is what Separador and
            // Button get because they have no .NET type.
            get { return Type.GetTypeCode(m_type); }
        }

        public Type Type
        {
            get { return m_type; }
        }
        /// <summary>
        /// DbType
        /// </summary>
        public SqlDbType DbType
        {
            get { return m_dbType; }
        }
        /// <summary>
        /// Size sentinel: NombreBD prints it as MAX, and because it exceeds 200, EsAtributoGrande
        /// treats such entries as large.
        /// </summary>
        public const int K_SIZEMAX = 11111;
        private const string K_TIPO_OBJETO = "Tipo Dato";
        public const int K_TIDA_CODIGO_FORMULA = 2;
        /// <summary>
        /// Obtiene el tipo de modelo
        /// </summary>
        /// <returns></returns>
        public static DataType Obtener(EnumIdTipoDato intId)
        {
            // Throws a plain Exception naming the id when it is not in the catalog, for example an
            // enum value cast from an integer that GetAll never adds.
            DataType r;

            if (ObtenerTodos().TryGetValue(intId, out r) == false)
                throw new Exception("Datatype " + intId.ToString() + " not found");
            return r;
        }

        /// <summary>
        /// Dictionary.Add throws on a repeated id, which would fail the static initializer and make
        /// every later use of the type throw TypeInitializationException, so each EnumIdTipoDato
        /// may be added at most once. The date samples read DateTime.Now here, so they hold the
        /// time the catalog was built.
        /// </summary>
        private static Dictionary<EnumIdTipoDato, DataType> GetAll()
        {
            var r = new Dictionary<EnumIdTipoDato, DataType>();
            Add(r, EnumIdTipoDato.ArchivoSmall, "ARCHIVO", "Archivo (S)", "BIGINT", "0", 0, typeof(Int64), SqlDbType.Image, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.ArchivoLarge, "ARCHIVO", "Archivo (L)", "BIGINT", "0", 0, typeof(Int64), SqlDbType.Image, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.ArchivoMedium, "ARCHIVO", "Archivo (M)", "BIGINT", "0", 0, typeof(Int64), SqlDbType.Image, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.Color, "COLOR", "Color", "varchar", "'cccccc'", 7, typeof(string), SqlDbType.VarChar, false, "#cccccc", "string", "string");
            Add(r, EnumIdTipoDato.Cursor, "CURSOR", "Cursor (no usar)", "NONE", "NULL", 0, typeof(object), SqlDbType.BigInt, true, null, "", "");
            Add(r, EnumIdTipoDato.Descripcion, "TEXTO", "Descripción", "VARCHAR", "'Descripcion'", 100, typeof(string), SqlDbType.VarChar, false, "TEXT", "string", "string");
            Add(r, EnumIdTipoDato.DescripcionMedia, "DESCRIPCIONMEDIA", "Descripción Media", "VARCHAR", "'Descripcion'", 500, typeof(string), SqlDbType.VarChar, false, "TEXT", "string", "string");
            Add(r, EnumIdTipoDato.DescripcionLarga, "DESCRIPCION_LARGA", "Descripción Larga", "VARCHAR", "'Descripcion'", K_SIZEMAX, typeof(string), SqlDbType.VarChar, false, "TEXT", "string", "string");
            Add(r, EnumIdTipoDato.Dia, "DIA", "Día", "DATETIME", "dbo.GetDate()", 0, typeof(DateTime), SqlDbType.DateTime, true, DateTime.Now, "Date", "string");
            Add(r, EnumIdTipoDato.DiaHora, "DIAHORA", "Día/Hora", "datetime", "dbo.GetDate()", 0, typeof(DateTime), SqlDbType.DateTime, true, DateTime.Now, "Date", "string");
            Add(r, EnumIdTipoDato.Hora, "HORA", "Hora", "time", "dbo.GetDate()", 0, typeof(TimeSpan), SqlDbType.Time, true, TimeSpan.FromDays(1), "Date", "string");
            Add(r, EnumIdTipoDato.Imagen, "IMAGEN", "Imagen", "BIGINT", "0", 0, typeof(Int64), SqlDbType.Image, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.Info, "INFO", "Info", "varchar", "'info'", K_SIZEMAX, typeof(string), SqlDbType.VarChar, false, "info", "string", "string");
            Add(r, EnumIdTipoDato.Instancia, "INSTANCIA", "Instancia", "INT", "1", 0, typeof(Int64), SqlDbType.Int, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.Link, "LINK", "Link", "VARCHAR", "'link'", 500, typeof(string), SqlDbType.VarChar, false, "link", "string", "string");
            Add(r, EnumIdTipoDato.Logico, "LOGICO", "Lógico", "CHAR", "'S'", 1, typeof(Boolean), SqlDbType.Char, false, true, "boolean", "boolean");
            Add(r, EnumIdTipoDato.Mail, "MAIL", "Mail", "varchar", "'xx@gmail.com'", 100, typeof(string), SqlDbType.VarChar, false, "usuario@correo.example", "string", "string");
            Add(r, EnumIdTipoDato.Mes, "MES", "Mes", "DATETIME", "dbo.GetDate()", 0, typeof(DateTime), SqlDbType.DateTime, true, DateTime.Now, "Date", "string");
            Add(r, EnumIdTipoDato.Moneda, "MONEDA", "Moneda", "MONEY", "1.52", 0, typeof(double), SqlDbType.Money, true, 10.5, "number", "number");
            Add(r, EnumIdTipoDato.NumeroDecimal, "DECIMAL", "Decimal", "FLOAT", "1.5", 0, typeof(decimal), SqlDbType.Float, true, 20.5, "number", "number");
            Add(r, EnumIdTipoDato.NumeroEntero, "ENTERO", "Entero", "int", "0", 0, typeof(Int64), SqlDbType.Int, true, 76, "number", "integer");
            Add(r, EnumIdTipoDato.NumeroEnteroCorto, "ENTERO_CORTO", "Entero corto", "int", "0", 0, typeof(Int64), SqlDbType.Int, true, 76, "number", "integer");
            Add(r, EnumIdTipoDato.Perfil, "PERFIL", "Perfil", "int", "0", 0, typeof(Int64), SqlDbType.Int, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.Phone, "PHONE", "Teléfono", "varchar", "5550-0100", 100, typeof(string), SqlDbType.VarChar, true, "5550-0100", "string", "string");
            Add(r, EnumIdTipoDato.Separador, "SEPARADOR", "Separador", "NONE", "NONE", 0, null, SqlDbType.Int, true, null, "any", "");
            Add(r, EnumIdTipoDato.TextoEnriquecido, "TEXTO_ENRIQUECIDO", "Texto enriquecido", "VARCHAR", "'Descripcion'", K_SIZEMAX, typeof(string), SqlDbType.VarChar, false, "<b>text</b>", "string", "string");
            Add(r, EnumIdTipoDato.Usuario, "USUARIO", "Usuario", "INT", "0", 0, typeof(string), SqlDbType.VarChar, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.UsuarioRA, "USUARIORA", "Usuario RA", "INT", "0", 0, typeof(string), SqlDbType.VarChar, true, 1, "number", "integer");
            Add(r, EnumIdTipoDato.Button, "BUTTON", "Button", "NONE", "NONE", 0, null, SqlDbType.Int, true, null, "any", "");
            return r;
        }
        /// <summary>
        /// Returns the live catalog dictionary itself, so a caller that adds or removes entries
        /// changes every later lookup.
        /// </summary>
        public static Dictionary<EnumIdTipoDato, DataType> ObtenerTodos()
        {
            return s_todos;
        }
        private static void Add(Dictionary<EnumIdTipoDato, DataType> a, EnumIdTipoDato id, string code, string title, string dbTypeName, string sample, int size, Type type, SqlDbType sqlDbType, bool applyNulableSymbol, object netSample,string TSName, string OAName)
        {
            // sample becomes Ejemplo and netSample becomes NetSample, while dbTypeName and size
            // together make up NombreBD.
            a.Add(id, new DataType(id, code, title, dbTypeName, sample, size, type, sqlDbType, applyNulableSymbol, netSample, TSName, OAName));
        }
        private DataType(EnumIdTipoDato id, string codigo, string nombre, string tipoDatoDB, string ejemplo, int tamaño, Type tipo, SqlDbType dbType, bool applyNulableSymbol, object netSample, string TSName, string OAName)
        {
            m_id = id;
            m_strCodigo = codigo;
            m_strNombre = nombre;
            m_strTipoDatoDB = tipoDatoDB;
            m_strEjemplo = ejemplo;
            m_tamaño = tamaño;
            m_type = tipo;
            m_dbType = dbType;
            ApplyNulableSymbol = applyNulableSymbol;
            this.NetSample = netSample;
            this.TSName = TSName;
            this.OAName = OAName;
        }
        public bool EsAtributoGrande()
        {
            // Uses non-short-circuit |, so every test runs; sizes above 200 also count, so
            // DescripcionMedia and Link (500) are large and Descripcion (100) is not.
            return this.id == EnumIdTipoDato.TextoEnriquecido | this.Tamaño > 200 | this.id == EnumIdTipoDato.DescripcionLarga | this.id == EnumIdTipoDato.Separador;
        }

        public bool EsTexto()
        {
            // Only Descripcion and DescripcionLarga count; DescripcionMedia and TextoEnriquecido
            // return false.
            return this.id == EnumIdTipoDato.Descripcion | this.id == EnumIdTipoDato.DescripcionLarga;
        }
        public bool EsMail()
        {
            return this.id == EnumIdTipoDato.Mail;
        }
        public bool EsNumerico()
        {
            EnumIdTipoDato a = this.id;
            // Only these three count; NumeroEnteroCorto, Instancia and Perfil return false even
            // though they are Int64-backed.
            return a == EnumIdTipoDato.NumeroDecimal | a == EnumIdTipoDato.NumeroEntero | a == EnumIdTipoDato.Moneda;
        }

        public bool EsAlgunaClaseDeTexto()
        {
            EnumIdTipoDato a = this.id;
            // Differs from EsTexto: TextoEnriquecido counts here and DescripcionLarga does not.
            return a == EnumIdTipoDato.Descripcion | a == EnumIdTipoDato.TextoEnriquecido;
        }

        public bool EsAlgunaClaseDeFecha()
        {
            EnumIdTipoDato a = this.id;
            // Hora is excluded here; EsHora covers it.
            return a == EnumIdTipoDato.Dia | a == EnumIdTipoDato.DiaHora | a == EnumIdTipoDato.Mes;
        }

        public bool EsSeparador()
        {
            return this.id == EnumIdTipoDato.Separador;
        }
        public bool EsFisico()
        {
            // False only for Separador and Button, the two entries whose .NET type is null.
            return this.id != EnumIdTipoDato.Separador && this.id != EnumIdTipoDato.Button;
        }
        public bool EsDia()
        {
            return this.id == EnumIdTipoDato.Dia;
        }
        public bool EsLogico()
        {
            return this.id == EnumIdTipoDato.Logico;
        }
        public bool EsTextoEnriquecido()
        {
            return this.id == EnumIdTipoDato.TextoEnriquecido;
        }
        public bool EsArchivo()
        {
            // Imagen counts as a file; mixing | and || gives the same result here because every
            // operand is a plain bool comparison.
            return this.id == EnumIdTipoDato.ArchivoLarge | this.id == EnumIdTipoDato.ArchivoMedium | this.id == EnumIdTipoDato.ArchivoSmall || this.id == EnumIdTipoDato.Imagen;
        }
        public bool EsLink()
        {
            return this.id == EnumIdTipoDato.Link;
        }
        public bool EsUsuario()
        {
            return this.id == EnumIdTipoDato.Usuario | this.id == EnumIdTipoDato.UsuarioRA;
        }
        public bool EsHora()
        {
            return this.id == EnumIdTipoDato.Hora;
        }
        public bool EsPerfil() {
            return this.id == EnumIdTipoDato.Perfil;
        }
        public bool EsBasico()
        {
            // False for the three Archivo kinds, Imagen and TextoEnriquecido; everything else,
            // including Separador and Button, counts as basic.
            return !(this.EsArchivo() | this.EsTextoEnriquecido());
        }
        public bool EsDecimal()
        {
            return this.id == EnumIdTipoDato.NumeroDecimal;
        }
        /// <summary>
        /// Obtiene un datatype a partir del tipo en formato .Net
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        public static DataType GetFromSystemType(Type type)
        {
            // Caches per Type under a lock on m_typeToSystemType; the lock covers the lookup and
            // the fill, and the null check and throw run after it is released.
            DataType r = null;
            lock (m_typeToSystemType)
            if (m_typeToSystemType.TryGetValue(type, out r) == false)
            {
                // Short, int, long and byte map to NumeroEntero, double to NumeroDecimal, object
                // and byte[] to ArchivoLarge, and string to Descripcion. Any other type takes the
                // first catalog entry with that .NET type, so bool gives Logico and TimeSpan gives
                // Hora, while DateTime matches Dia, DiaHora and Mes, and the one returned depends
                // on the dictionary's enumeration order.
                if (type == typeof(short) | type == typeof(long) | type == typeof(int) | type == typeof(Byte))
                    r = Obtener(EnumIdTipoDato.NumeroEntero);
                else if (type == typeof(double))
                    r = Obtener(EnumIdTipoDato.NumeroDecimal);
                else if (type == typeof(object))
                    r = Obtener(EnumIdTipoDato.ArchivoLarge);
                else if (type == typeof(byte[]))
                    r = Obtener(EnumIdTipoDato.ArchivoLarge);
                else if (type == typeof(string))
                    r = Obtener(EnumIdTipoDato.Descripcion);
                else
                    r = ObtenerTodos().Values.Where(t => t.Type == type).FirstOrDefault();
                // A miss is cached as null too, so a later call with the same type skips the scan
                // and goes straight to the throw below.
                m_typeToSystemType[type] = r;
            
            }

            // Unmatched types such as float or Guid end here with an Exception naming the type; a
            // null type fails earlier, in TryGetValue, with ArgumentNullException.
            if (r == null)
                throw new Exception("Type not found " + type.Name);
            return r;
        }

        public static DataType ObtenerDesdeCodigo(string codigo)
        {
            // NUMERO and TEXTO_LINK are accepted as aliases that no entry uses as its Codigo.
            if (codigo == "NUMERO")
                return Obtener(EnumIdTipoDato.NumeroEntero);
            else if (codigo == "TEXTO_LINK")
                return Obtener(EnumIdTipoDato.Link);
            // Matches Codigo exactly and case-sensitively, and the first hit wins; the three
            // Archivo entries share ARCHIVO, so the one returned depends on enumeration order, and
            // a null or unknown code throws.
            foreach (DataType r in ObtenerTodos().Values)
            {
                if (r.Codigo==codigo)
                    return r;
            }
            throw new Exception("Tipo de dato con codigo " + codigo + " no encontrado");
        }

        /// <summary>
        /// Descripcion
        /// </summary>
        public string Descripcion
        {
            get { return Nombre; }
            // Renames the shared catalog instance, so every later lookup of this type sees the new
            // Nombre.
            set { m_strNombre = value; }
        }

        internal bool IsInstance()
        {
            return this.id == EnumIdTipoDato.Instancia;
        }



        public string NullableSymbolIfApply()
        {
            // Gives "?" for entries flagged ApplyNulableSymbol, so NumeroEntero gives "?" and
            // Descripcion gives "".
            return this.ApplyNulableSymbol ? "?" : "";
        }

        /// <summary>
        /// Settable on the shared instance; the date entries start with the DateTime.Now read when
        /// the catalog was built.
        /// </summary>
        public object NetSample { get; set; }

        /// <summary>
        /// Both are fixed at construction; Separador and Button use "any" and "", and Cursor uses
        /// "" for both.
        /// </summary>
        public string TSName { get; private set; }
        public string OAName { get; private set; }
    }
    #endregion

    /// <summary>
    /// Key names exposed as properties that each return a fixed literal, so the text lives in one
    /// place. The property names and the key text differ in places, for example
    /// LastGoodBuildSchemaDefinition is "LAST_BUILD_SCHEMA" and DefaultDashboard is
    /// "DASHBOARD_DEFAULT", so match stored data by the literal.
    /// </summary>
    public static class ParameterKeys
    {
        public static string ReuseScriptEngine
        {
            get
            {
                return "REUSE_SCRIPT_ENGINE";
            }
        }
        public static string ValidateVersion {
            get {
                {
                    return "VALIDATE_VERSION";
                }
            }
        }
        public static string ValidationErrors {
            get {
                {
                    return "VALIDATION_ERRORS";
                }
            }
        }
        public static string BuildVersion
        {
            get
            {
                return "BUILD_VERSION";
            }
        }
        public static string LastGoodBuildSchemaDefinition
        {
            get
            {
                return "LAST_BUILD_SCHEMA";
            }
        }
        public static string MaintenanceMode
        {
            get
            {
                return "MAINTENANCE_MODE";
            }
        }
        
        public static string DefaultDashboard
        {
            get
            {
                return "DASHBOARD_DEFAULT";
            }
        }

        /// <summary>
        /// Identify version of schema for clients
        /// </summary>
        public static string SchemaVersion
        {
            get
            {
                return "SCHEMA_VERSION";
            }
        }

        /// <summary>
        /// when a schema mod is done, increment schemaVersion and store it in PARAMETERS table using this key
        /// </summary>
        public static string LastPushSchemaVersion
        {
            get
            {
                return "LAST_PUSH_SCH_VER";
            }
        }
        public static string MailSenderName
        {
            get
            {
                return "MAILSENDER";
            }
        }
        public static string MailSenderMail
        {
            get
            {
                return "MAILSENDERMAIL";
            }
        }
        public static string PreBuildSQL
        {
            get
            {
                return "PREBUILDSQL";
            }
        }
        public static string PostBuildSQL
        {
            get
            {
                return "POSTBUILDSQL";
            }
        }
        public static string PostBuildSQLCustom
        {
            get
            {
                return "POSTBUILDSQLCUSTOM";
            }
        }
        public static string ViewsDefinitions
        {
            get
            {
                return "VIEWSDEFINITIONS";
            }
        }
        public static string CompiledScripts
        {
            get
            {
                return "COMPILEDSCRIPTS";
            }
        }
        public static string UseHangFire
        {
            get
            {
                return "USEHANGFIRE";
            }
        }
        public static string BuildJobId
        {
            get
            {
                return "BUILDJOBID";
            }
        }
    }
}
