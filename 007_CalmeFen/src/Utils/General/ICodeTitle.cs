namespace CalmeFen.Utils.General
{
    //Interfaz para generar una lista genérica de pares (clave,value) que se puede usar como valores dentro de combos, etc.
    //Fue diseñada en principio para listar las categorias de seguridad independientemente de su entidad base.
    //El fieldCode y el fieldTitle le indican a la interfaz las propiedades que realmente están usando para ser convertidas en code y en title.
    public interface ICodeTitle {
        /// <summary>
        /// code and title hold the values, and fieldCode and fieldTitle name the source properties
        /// they come from.
        /// </summary>
        string code { get; set; }
        string title { get; set; }
        string fieldCode { get; }
        string fieldTitle { get; }

    }
}
