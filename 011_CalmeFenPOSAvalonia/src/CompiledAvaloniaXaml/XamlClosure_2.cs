using System;
using Avalonia.Media.Immutable;

namespace CompiledAvaloniaXaml
{
    /// <summary>
    /// The deferred DataGrid selection and focus brushes registered by ce.Build: Build_1 to Build_6
    /// for the dark theme and Build_7 to Build_12 for the light one, in the order of their keys
    /// there (selected, selected hovered, selected unfocused, selected hovered unfocused, focus
    /// primary, focus secondary). The selection is the theme's cyan at low opacity.
    /// </summary>
    internal static class XamlClosure_2
    {
        public static object Build_1(IServiceProvider sp) => new ImmutableSolidColorBrush(0x3300CCFFu);
        public static object Build_2(IServiceProvider sp) => new ImmutableSolidColorBrush(0x4D00CCFFu);
        public static object Build_3(IServiceProvider sp) => new ImmutableSolidColorBrush(0x2600CCFFu);
        public static object Build_4(IServiceProvider sp) => new ImmutableSolidColorBrush(0x4000CCFFu);
        public static object Build_5(IServiceProvider sp) => new ImmutableSolidColorBrush(0xFF00CCFFu);
        public static object Build_6(IServiceProvider sp) => new ImmutableSolidColorBrush(0x00000000u);
        public static object Build_7(IServiceProvider sp) => new ImmutableSolidColorBrush(0x290098C7u);
        public static object Build_8(IServiceProvider sp) => new ImmutableSolidColorBrush(0x400098C7u);
        public static object Build_9(IServiceProvider sp) => new ImmutableSolidColorBrush(0x1F0098C7u);
        public static object Build_10(IServiceProvider sp) => new ImmutableSolidColorBrush(0x330098C7u);
        public static object Build_11(IServiceProvider sp) => new ImmutableSolidColorBrush(0xFF0098C7u);
        public static object Build_12(IServiceProvider sp) => new ImmutableSolidColorBrush(0x00FFFFFFu);
    }
}
