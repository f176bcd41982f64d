/*
 * Customer form as a presenter sees it: combo boxes of PaisModel, TipoDeDocumentoModel,
 * CondicionDeIVAModel and ProvinciaModel items, a busy indicator, and text boxes for mail, name,
 * address, code, document number, phone, postal code and locality. Every control is exposed
 * through a get-only property.
 */
using CalmeFen.POS.Business.Models;

namespace CalmeFen.POS.Business.Interfaces.IViews
{
    public interface ICustomerView : IView
    {
        IComboBox<PaisModel> ComboPaises { get; }
        IComboBox<TipoDeDocumentoModel> ComboTiposDeDocumento { get; }
        IComboBox<CondicionDeIVAModel> ComboCondicionesDeIVA { get; }
        IComboBox<ProvinciaModel> ComboProvincias { get; }
        IBusyIndicator BusyIndicator { get; }
        ITextBox TextMail { get; }
        ITextBox TextNombre { get;  }
        ITextBox TextDireccion { get;  }
        ITextBox TextCodigo { get;  }
        ITextBox TextNumeroDeDocumento { get;  }
        ITextBox TextTelefono { get;  }
        ITextBox TextCodigoPostal { get; }
        ITextBox TextLocalidad { get; }
    }
}
