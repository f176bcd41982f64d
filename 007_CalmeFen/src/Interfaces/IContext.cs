using System.Collections.Generic;

namespace CalmeFen.Interfaces {
    /// <summary>
    /// Contexto de la ejecución.
    /// Mientras que los datos de la sesión se mantiene durante todo el tiempo que el usuario esté logueado,
    /// datos que no varían durante la comunicación, como login, schema, etc, en Context se mantienen
    /// datos de una llamada específica a alguna de las funciones de alguna de las capas.
    /// </summary>
    public interface IContext {
        /// <summary>
        /// El banco de datos (en el caso de DALRERO) o tenant(para otros productos), según corresponda.
        /// </summary>
         string login {get;set;}

        /// <summary>
        /// Nombre del esquema de datos o tenant
        /// </summary>
        string schemaName {get;set;} //Es el nombre del esquema de datos o tenant

        /// <summary>
        /// Nombre del esquema de datos.
        /// En el caso de DALRERO, es el nombre de la base de datos que corresponde al usuario.
        /// <para>Ej: 154_3_BAS_DEMO</para>
        /// </summary>
        string schemaDatabaseName { get; set; }

        /// <summary>
        /// Id del esquema de datos.
        /// </summary>
        long schemaId { get; set; }

        /// <summary>
        /// Mapea un path lógico en un path físico
        /// </summary>
        /// <param name="p">Path lógico</param>
        /// <returns>Path físico</returns>
        string MapPath(string p);

        /// <summary>
        /// Nivel de log que será mostrado
        /// </summary>
        int minLogLevelOutput { get; set; }

        /// <summary>
        /// Id de la operación en curso.
        /// </summary>
        string operationId { get; set; }

        /// <summary>
        /// Aux es una tabla que puede ser poblada en la definición del módulo y que puede condicionar el comportamiento de otros objetos,
        /// por ejemplo los comportamientos de las vistas.
        /// </summary>
        Dictionary<string, object> aux {get;}

        /// <summary>
        /// Id del usuario que ejecuta la operación.
        /// </summary>
        long userId { get; set; }

        /// <summary>
        /// Incrementa la versión del esquema. 
        /// Usado para chequeo de eclisis de versiones después de operaciones triviales o intermedias, que no requieren rebuildear el esquema.
        /// </summary>
        void IncrementSchemaVersion();
    }
}
