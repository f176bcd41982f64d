#pragma warning disable 1591

namespace CompiledAvaloniaXaml {
    /// <summary>
    /// Theme/Layout.axaml
    /// </summary>
    public partial class LayoutResourceLoader
    {
        /// <summary>
        /// Theme/Layout.axaml
        /// </summary>
        public static void PopulateResources(global::System.IServiceProvider serviceProvider, global::Avalonia.Controls.ResourceDictionary resources)
        {
            resources.EnsureCapacity(resources.Count + 13);
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenRadiusXs", new global::Avalonia.CornerRadius(6d, 6d, 6d, 6d));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenRadiusSm", new global::Avalonia.CornerRadius(10d, 10d, 10d, 10d));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenRadius", new global::Avalonia.CornerRadius(14d, 14d, 14d, 14d));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenRadiusMd", new global::Avalonia.CornerRadius(16d, 16d, 16d, 16d));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenRadiusLg", new global::Avalonia.CornerRadius(18d, 18d, 18d, 18d));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenRadiusXl", new global::Avalonia.CornerRadius(24d, 24d, 24d, 24d));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenRadiusPill", new global::Avalonia.CornerRadius(999d, 999d, 999d, 999d));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenShadowSm", global::Avalonia.Media.BoxShadows.Parse("0 1 3 0 #4D00121C"));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenShadowMd", global::Avalonia.Media.BoxShadows.Parse("0 4 14 0 #4200141E"));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenShadowLg", global::Avalonia.Media.BoxShadows.Parse("0 12 40 0 #57001A28, 0 2 12 0 #0F00CCFF"));
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenTopbarHeight", 56d);
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenSidebarWidth", 240d);
            ((global::System.Collections.Generic.IDictionary<object, object>)resources).Add("CalmefenPagePadding", new global::Avalonia.Thickness(28d, 28d, 28d, 28d));
        }

        public static global::Avalonia.Controls.ResourceDictionary CreateResources(global::System.IServiceProvider serviceProvider)
        { var rv = new global::Avalonia.Controls.ResourceDictionary(); LayoutResourceLoader.PopulateResources(serviceProvider, rv); return rv; }
    }
}

#pragma warning restore 1591
