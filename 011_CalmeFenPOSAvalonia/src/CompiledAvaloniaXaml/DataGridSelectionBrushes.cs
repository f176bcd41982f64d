using System;
using Avalonia.Media.Immutable;

namespace CompiledAvaloniaXaml
{
    /// <summary>
    /// The deferred DataGrid selection and focus brushes registered by ControlThemes.Build, for
    /// the dark theme and for the light one: selected, selected hovered, selected unfocused,
    /// selected hovered unfocused, focus primary, focus secondary. The selection is the theme's
    /// cyan at low opacity.
    /// </summary>
    internal static class DataGridSelectionBrushes
    {
        public static object DarkSelected(IServiceProvider sp) => new ImmutableSolidColorBrush(0x3300CCFFu);
        public static object DarkSelectedHovered(IServiceProvider sp) => new ImmutableSolidColorBrush(0x4D00CCFFu);
        public static object DarkSelectedUnfocused(IServiceProvider sp) => new ImmutableSolidColorBrush(0x2600CCFFu);
        public static object DarkSelectedHoveredUnfocused(IServiceProvider sp) => new ImmutableSolidColorBrush(0x4000CCFFu);
        public static object DarkFocusPrimary(IServiceProvider sp) => new ImmutableSolidColorBrush(0xFF00CCFFu);
        public static object DarkFocusSecondary(IServiceProvider sp) => new ImmutableSolidColorBrush(0x00000000u);
        public static object LightSelected(IServiceProvider sp) => new ImmutableSolidColorBrush(0x290098C7u);
        public static object LightSelectedHovered(IServiceProvider sp) => new ImmutableSolidColorBrush(0x400098C7u);
        public static object LightSelectedUnfocused(IServiceProvider sp) => new ImmutableSolidColorBrush(0x1F0098C7u);
        public static object LightSelectedHoveredUnfocused(IServiceProvider sp) => new ImmutableSolidColorBrush(0x330098C7u);
        public static object LightFocusPrimary(IServiceProvider sp) => new ImmutableSolidColorBrush(0xFF0098C7u);
        public static object LightFocusSecondary(IServiceProvider sp) => new ImmutableSolidColorBrush(0x00FFFFFFu);
    }
}
