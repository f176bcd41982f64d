using System.Threading.Tasks;
using Avalonia.Media;
using Avalonia.Media.Imaging;
using CommunityToolkit.Mvvm.ComponentModel;
using CalmeFen.Interfaces;
using CalmeFen.POS.Core.Services;
using CalmeFen.POS.Model;

namespace CalmeFen.POS.Avalonia.ViewModels;

/// <summary>
/// One article of the search popup or the catalogue: the material, its rubro and its picture,
/// which loads after the item is shown.
/// </summary>
public partial class ArticleSearchResult : ViewModelBase
{
    /// <summary>
    /// Stock at or under this many units counts as low.
    /// </summary>
    public const int K_STOCK_BAJO = 5;

    public ArticleSearchResult(Material material)
    {
        Material = material;
    }

    public Material Material { get; }

    /// <summary>
    /// The group of MATE_AGRUPACION ("grupo/subgrupo"); null when the article has none.
    /// </summary>
    public string Rubro
    {
        get
        {
            var grupo = Material.MATE_AGRUPACION?.Split('/')[0];
            return string.IsNullOrEmpty(grupo) ? null : grupo;
        }
    }

    public bool SinStock => (Material.Stock ?? 0) <= 0;

    public bool StockBajo => !SinStock && Material.Stock <= K_STOCK_BAJO;

    [ObservableProperty]
    private IImage image;

    public async Task LoadImageAsync(ClientConfiguration clientConfiguration, IContext context, int px)
    {
        if (Material.id == null)
        {
            return;
        }
        var id = Material.id.Value;
        var bitmap = await Task.Run(() =>
        {
            var path = ArticleImageService.TryGetImagePath(id, clientConfiguration, context);
            if (path == null)
            {
                return null;
            }
            try
            {
                using var stream = System.IO.File.OpenRead(path);
                return Bitmap.DecodeToWidth(stream, px);
            }
            catch (System.Exception)
            {
                // A cached file that is not a picture leaves the placeholder.
                return null;
            }
        });
        if (bitmap != null)
        {
            global::Avalonia.Threading.Dispatcher.UIThread.Post(() => Image = bitmap);
        }
    }
}
