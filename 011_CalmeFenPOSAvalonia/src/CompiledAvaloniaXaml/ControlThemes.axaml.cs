/*
 * Builds the program's shared style set. It fills a resource dictionary with dark and light
 * variants of DataGrid selection and focus brushes plus shared opacity values, installs it as the
 * resources of the given Styles object, and then appends class-based styles for cards, buttons,
 * text boxes, text blocks and badges. Most setters go through DynamicSetter, so each holds a
 * resource key that is looked up when the style applies and is looked up again when that resource
 * changes, such as on a theme-variant switch. Styles are appended in order, and where two matching
 * styles set the same property at equal priority the later one wins; each state style (active,
 * pointerover, disabled, focus) is added after its base style for that reason.
 */
using System;
using Avalonia;
using Avalonia.Controls;
using Avalonia.Controls.Presenters;
using Avalonia.Controls.Primitives;
using Avalonia.Input;
using Avalonia.Layout;
using Avalonia.Markup.Xaml.MarkupExtensions;
using Avalonia.Media;
using Avalonia.Media.Immutable;
using Avalonia.Styling;
using Shapes = Avalonia.Controls.Shapes;

namespace CompiledAvaloniaXaml
{
    public partial class ControlThemes
    {
        /// <summary>
        /// Resources are assigned first and the styles appended after, in an order that fixes which
        /// setter wins when several styles match one control.
        /// </summary>
        public static void Build(global::System.IServiceProvider sp, global::Avalonia.Styling.Styles obj)
        {
            // Root dictionary that holds the theme dictionaries and the variant-independent
            // opacity values.
            var resources = new ResourceDictionary();

            // Dictionary consulted only while the dark theme variant is active; its Key is set to
            // the same variant it is registered under below.
            var dark = new ResourceDictionary();
            ((IThemeVariantProvider)dark).Key = ThemeVariant.Dark;
            // Deferred entries are created on first lookup of their key rather than here, so
            // brushes never requested are never built.
            dark.AddDeferred("DataGridRowSelectedBackgroundBrush", DataGridSelectionBrushes.DarkSelected);
            dark.AddDeferred("DataGridRowSelectedHoveredBackgroundBrush", DataGridSelectionBrushes.DarkSelectedHovered);
            dark.AddDeferred("DataGridRowSelectedUnfocusedBackgroundBrush", DataGridSelectionBrushes.DarkSelectedUnfocused);
            dark.AddDeferred("DataGridRowSelectedHoveredUnfocusedBackgroundBrush", DataGridSelectionBrushes.DarkSelectedHoveredUnfocused);
            dark.AddDeferred("DataGridCellFocusVisualPrimaryBrush", DataGridSelectionBrushes.DarkFocusPrimary);
            dark.AddDeferred("DataGridCellFocusVisualSecondaryBrush", DataGridSelectionBrushes.DarkFocusSecondary);
            // Registering under ThemeVariant.Dark makes lookups of these keys resolve here while
            // the dark variant is active.
            resources.ThemeDictionaries.Add(ThemeVariant.Dark, dark);

            // Mirrors the dark dictionary key for key, so every DataGrid brush name resolves under
            // both variants and swaps when the variant changes.
            var light = new ResourceDictionary();
            ((IThemeVariantProvider)light).Key = ThemeVariant.Light;
            light.AddDeferred("DataGridRowSelectedBackgroundBrush", DataGridSelectionBrushes.LightSelected);
            light.AddDeferred("DataGridRowSelectedHoveredBackgroundBrush", DataGridSelectionBrushes.LightSelectedHovered);
            light.AddDeferred("DataGridRowSelectedUnfocusedBackgroundBrush", DataGridSelectionBrushes.LightSelectedUnfocused);
            light.AddDeferred("DataGridRowSelectedHoveredUnfocusedBackgroundBrush", DataGridSelectionBrushes.LightSelectedHoveredUnfocused);
            light.AddDeferred("DataGridCellFocusVisualPrimaryBrush", DataGridSelectionBrushes.LightFocusPrimary);
            light.AddDeferred("DataGridCellFocusVisualSecondaryBrush", DataGridSelectionBrushes.LightFocusSecondary);
            // Registered under ThemeVariant.Light, so the same six keys resolve here while the
            // light variant is active.
            resources.ThemeDictionaries.Add(ThemeVariant.Light, light);

            // The opacity values live in the root dictionary, outside both theme dictionaries, so
            // one value of 1.0 serves both variants.
            resources.Add("DataGridRowSelectedBackgroundOpacity", 1.0);
            resources.Add("DataGridRowSelectedHoveredBackgroundOpacity", 1.0);
            resources.Add("DataGridRowSelectedUnfocusedBackgroundOpacity", 1.0);
            resources.Add("DataGridRowSelectedHoveredUnfocusedBackgroundOpacity", 1.0);
            // Replaces whatever resource dictionary obj held before with the one built above.
            obj.Resources = resources;

            // Bordered containers with class card get theme-driven background, radius and shadow,
            // with a fixed 24-unit padding on every side.
            obj.Add(new Style(x => x.OfType<Border>().Class("card"))
            {
                Setters =
                {
                    DynamicSetter(Border.BackgroundProperty, "CalmefenCardBgBrush"),
                    DynamicSetter(Border.CornerRadiusProperty, "CalmefenRadius"),
                    DynamicSetter(Border.BoxShadowProperty, "CalmefenShadowSm"),
                    new Setter(Decorator.PaddingProperty, new Thickness(24.0, 24.0, 24.0, 24.0)),
                }
            });

            // Thickness arguments run left, top, right, bottom, so the padding here is 16
            // horizontally and 10 vertically.
            obj.Add(new Style(x => x.OfType<Button>().Class("primary"))
            {
                Setters =
                {
                    DynamicSetter(TemplatedControl.BackgroundProperty, "CalmefenCyanSoftBrush"),
                    DynamicSetter(TemplatedControl.ForegroundProperty, "CalmefenTextCyanMutedBrush"),
                    new Setter(TemplatedControl.BorderThicknessProperty, new Thickness(0.0, 0.0, 0.0, 0.0)),
                    DynamicSetter(TemplatedControl.CornerRadiusProperty, "CalmefenRadiusSm"),
                    new Setter(TemplatedControl.PaddingProperty, new Thickness(16.0, 10.0, 16.0, 10.0)),
                    DynamicSetter(TemplatedControl.FontFamilyProperty, "CalmefenSansFontFamily"),
                    DynamicSetter(TemplatedControl.FontSizeProperty, "CalmefenFontSizeBody"),
                    new Setter(TemplatedControl.FontWeightProperty, FontWeight.Medium),
                    new Setter(InputElement.CursorProperty, new Cursor(StandardCursorType.Hand)),
                }
            });

            // Template() reaches into the button's control template, so only the content presenter
            // fades to 0.88 while hovered; the button's background keeps full opacity.
            obj.Add(new Style(x => x.OfType<Button>().Class("primary").Class(":pointerover").Template().OfType<ContentPresenter>())
            {
                Setters =
                {
                    new Setter(Visual.OpacityProperty, 0.88),
                }
            });

            // Added after the hover style, so if a disabled primary button also matched
            // pointerover, the 0.5 value would override the 0.88.
            obj.Add(new Style(x => x.OfType<Button>().Class("primary").Class(":disabled").Template().OfType<ContentPresenter>())
            {
                Setters =
                {
                    new Setter(Visual.OpacityProperty, 0.5),
                }
            });

            // Same shape as the primary button but with neutral brushes and no font-weight setter,
            // so its weight comes from any other style that sets it.
            obj.Add(new Style(x => x.OfType<Button>().Class("secondary"))
            {
                Setters =
                {
                    DynamicSetter(TemplatedControl.BackgroundProperty, "CalmefenBgElev2Brush"),
                    DynamicSetter(TemplatedControl.ForegroundProperty, "CalmefenTextBrush"),
                    new Setter(TemplatedControl.BorderThicknessProperty, new Thickness(0.0, 0.0, 0.0, 0.0)),
                    DynamicSetter(TemplatedControl.CornerRadiusProperty, "CalmefenRadiusSm"),
                    new Setter(TemplatedControl.PaddingProperty, new Thickness(16.0, 10.0, 16.0, 10.0)),
                    DynamicSetter(TemplatedControl.FontFamilyProperty, "CalmefenSansFontFamily"),
                    DynamicSetter(TemplatedControl.FontSizeProperty, "CalmefenFontSizeBody"),
                    new Setter(InputElement.CursorProperty, new Cursor(StandardCursorType.Hand)),
                }
            });

            // Applies to every TextBox without needing a class; the caret brush follows the same
            // resource key that the focused border uses.
            obj.Add(new Style(x => x.OfType<TextBox>())
            {
                Setters =
                {
                    DynamicSetter(TemplatedControl.BackgroundProperty, "CalmefenBgSoftBrush"),
                    DynamicSetter(TemplatedControl.ForegroundProperty, "CalmefenTextBrush"),
                    DynamicSetter(TemplatedControl.BorderBrushProperty, "CalmefenLineBrush"),
                    new Setter(TemplatedControl.BorderThicknessProperty, new Thickness(1.0, 1.0, 1.0, 1.0)),
                    DynamicSetter(TemplatedControl.CornerRadiusProperty, "CalmefenRadiusSm"),
                    new Setter(TemplatedControl.PaddingProperty, new Thickness(12.0, 10.0, 12.0, 10.0)),
                    DynamicSetter(TemplatedControl.FontFamilyProperty, "CalmefenSansFontFamily"),
                    DynamicSetter(TemplatedControl.FontSizeProperty, "CalmefenFontSizeBody"),
                    DynamicSetter(TextBox.CaretBrushProperty, "CalmefenCyanBrush"),
                }
            });

            // Matches only when the TextBox template contains a Border named PART_BorderElement;
            // the background is set again to the same soft brush so focus changes only the border
            // colour.
            obj.Add(new Style(x => x.OfType<TextBox>().Class(":focus").Template().OfType<Border>().Name("PART_BorderElement"))
            {
                Setters =
                {
                    DynamicSetter(Border.BorderBrushProperty, "CalmefenCyanBrush"),
                    DynamicSetter(Border.BackgroundProperty, "CalmefenBgSoftBrush"),
                }
            });

            // The mono, kpi-num, muted and error classes each set separate properties, so they can
            // be combined on one TextBlock; where two set the same property, the later style in
            // this list wins.
            obj.Add(new Style(x => x.OfType<TextBlock>().Class("mono"))
            {
                Setters =
                {
                    DynamicSetter(TextBlock.FontFamilyProperty, "CalmefenMonoFontFamily"),
                }
            });

            obj.Add(new Style(x => x.OfType<TextBlock>().Class("kpi-num"))
            {
                Setters =
                {
                    DynamicSetter(TextBlock.FontFamilyProperty, "CalmefenKpiNumFontFamily"),
                }
            });

            // The muted and error classes both set foreground and size; on a TextBlock carrying
            // both, error wins because it is added later.
            obj.Add(new Style(x => x.OfType<TextBlock>().Class("muted"))
            {
                Setters =
                {
                    DynamicSetter(TextBlock.ForegroundProperty, "CalmefenMutedBrush"),
                    DynamicSetter(TextBlock.FontSizeProperty, "CalmefenFontSizeMeta"),
                }
            });

            obj.Add(new Style(x => x.OfType<TextBlock>().Class("error"))
            {
                Setters =
                {
                    DynamicSetter(TextBlock.ForegroundProperty, "CalmefenRedBrush"),
                    DynamicSetter(TextBlock.FontSizeProperty, "CalmefenFontSizeMeta"),
                }
            });

            // This background is a fixed brush rather than a resource key, so unlike the dynamic
            // setters it does not change with the theme variant.
            obj.Add(new Style(x => x.OfType<Button>().Class("modo-pill"))
            {
                Setters =
                {
                    new Setter(TemplatedControl.BackgroundProperty, new ImmutableSolidColorBrush(0x00FFFFFFu)),
                    DynamicSetter(TemplatedControl.ForegroundProperty, "CalmefenMutedBrush"),
                    new Setter(TemplatedControl.BorderThicknessProperty, new Thickness(0.0, 0.0, 0.0, 0.0)),
                    DynamicSetter(TemplatedControl.CornerRadiusProperty, "CalmefenRadiusPill"),
                    new Setter(TemplatedControl.PaddingProperty, new Thickness(14.0, 6.0, 14.0, 6.0)),
                    DynamicSetter(TemplatedControl.FontFamilyProperty, "CalmefenSansFontFamily"),
                    DynamicSetter(TemplatedControl.FontSizeProperty, "CalmefenFontSizeMeta"),
                    new Setter(TemplatedControl.FontWeightProperty, FontWeight.SemiBold),
                    new Setter(InputElement.CursorProperty, new Cursor(StandardCursorType.Hand)),
                }
            });

            // Overrides only background and foreground from the modo-pill style above; radius,
            // padding and font settings carry over.
            obj.Add(new Style(x => x.OfType<Button>().Class("modo-pill").Class("active"))
            {
                Setters =
                {
                    DynamicSetter(TemplatedControl.BackgroundProperty, "CalmefenBgElev2Brush"),
                    DynamicSetter(TemplatedControl.ForegroundProperty, "CalmefenTextBrush"),
                }
            });

            // Padding of 7 on each side; the stroke colour of the icon comes from the two styles
            // that follow.
            obj.Add(new Style(x => x.OfType<Button>().Class("icon-pill"))
            {
                Setters =
                {
                    new Setter(TemplatedControl.PaddingProperty, new Thickness(7.0, 7.0, 7.0, 7.0)),
                }
            });

            // Matches Path, Rectangle and Ellipse at any depth inside an icon-pill button; other
            // shape types and fills are left untouched.
            obj.Add(new Style(x => Selectors.Or(
                x.OfType<Button>().Class("icon-pill").Descendant().OfType<Shapes.Path>(),
                x.OfType<Button>().Class("icon-pill").Descendant().OfType<Shapes.Rectangle>(),
                x.OfType<Button>().Class("icon-pill").Descendant().OfType<Shapes.Ellipse>()))
            {
                // Inactive icons draw their outlines with the muted brush.
                Setters =
                {
                    DynamicSetter(Shapes.Shape.StrokeProperty, "CalmefenMutedBrush"),
                }
            });

            // Added after the inactive selector, so for a button with both icon-pill and active
            // the text brush stroke overrides the muted one.
            obj.Add(new Style(x => Selectors.Or(
                x.OfType<Button>().Class("icon-pill").Class("active").Descendant().OfType<Shapes.Path>(),
                x.OfType<Button>().Class("icon-pill").Class("active").Descendant().OfType<Shapes.Rectangle>(),
                x.OfType<Button>().Class("icon-pill").Class("active").Descendant().OfType<Shapes.Ellipse>()))
            {
                // Active icons draw their outlines with the text brush.
                Setters =
                {
                    DynamicSetter(Shapes.Shape.StrokeProperty, "CalmefenTextBrush"),
                }
            });

            // Supplies only shape and padding; colour comes from a separate badge-red or
            // badge-amber class on the same Border.
            obj.Add(new Style(x => x.OfType<Border>().Class("badge"))
            {
                Setters =
                {
                    DynamicSetter(Border.CornerRadiusProperty, "CalmefenRadiusPill"),
                    new Setter(Decorator.PaddingProperty, new Thickness(7.0, 2.0, 7.0, 2.0)),
                }
            });

            // Sets only the background, so a red badge also needs the badge class to get its
            // rounded pill shape and padding.
            obj.Add(new Style(x => x.OfType<Border>().Class("badge-red"))
            {
                Setters =
                {
                    DynamicSetter(Border.BackgroundProperty, "CalmefenRedSoftBrush"),
                }
            });

            // Styles any TextBlock nested at any depth inside a red badge, giving it the red
            // foreground at caption size.
            obj.Add(new Style(x => x.OfType<Border>().Class("badge-red").Descendant().OfType<TextBlock>())
            {
                Setters =
                {
                    DynamicSetter(TextBlock.ForegroundProperty, "CalmefenRedBrush"),
                    DynamicSetter(TextBlock.FontSizeProperty, "CalmefenFontSizeCaption"),
                    new Setter(TextBlock.FontWeightProperty, FontWeight.SemiBold),
                }
            });

            // Amber counterpart of the red badge background, combined with the badge class in the
            // same way.
            obj.Add(new Style(x => x.OfType<Border>().Class("badge-amber"))
            {
                Setters =
                {
                    DynamicSetter(Border.BackgroundProperty, "CalmefenAmberSoftBrush"),
                }
            });

            // Amber counterpart of the red badge text style, with the same caption size and
            // weight.
            obj.Add(new Style(x => x.OfType<Border>().Class("badge-amber").Descendant().OfType<TextBlock>())
            {
                Setters =
                {
                    DynamicSetter(TextBlock.ForegroundProperty, "CalmefenAmberBrush"),
                    DynamicSetter(TextBlock.FontSizeProperty, "CalmefenFontSizeCaption"),
                    new Setter(TextBlock.FontWeightProperty, FontWeight.SemiBold),
                }
            });

            // Content stretches across the button's width while the button itself aligns left in
            // its parent, so its width comes from its content or an explicit width; zero padding
            // lets the content reach the rounded edges.
            obj.Add(new Style(x => x.OfType<Button>().Class("prod-card"))
            {
                Setters =
                {
                    DynamicSetter(TemplatedControl.BackgroundProperty, "CalmefenCardBgBrush"),
                    new Setter(TemplatedControl.BorderThicknessProperty, new Thickness(0.0, 0.0, 0.0, 0.0)),
                    DynamicSetter(TemplatedControl.CornerRadiusProperty, "CalmefenRadiusLg"),
                    new Setter(TemplatedControl.PaddingProperty, new Thickness(0.0, 0.0, 0.0, 0.0)),
                    new Setter(InputElement.CursorProperty, new Cursor(StandardCursorType.Hand)),
                    new Setter(ContentControl.HorizontalContentAlignmentProperty, HorizontalAlignment.Stretch),
                    new Setter(Layoutable.HorizontalAlignmentProperty, HorizontalAlignment.Left),
                }
            });

            // Added after the base prod-card style, so the elevated background replaces the card
            // background only while the pointer is over the button.
            obj.Add(new Style(x => x.OfType<Button>().Class("prod-card").Class(":pointerover"))
            {
                Setters =
                {
                    DynamicSetter(TemplatedControl.BackgroundProperty, "CalmefenBgElev2Brush"),
                }
            });
        }

        /// <summary>
        /// Wraps a resource key so the setter's value is looked up from the resource tree when the
        /// style applies, not fixed when Build runs.
        /// </summary>
        private static Setter DynamicSetter(AvaloniaProperty property, string key)
        {
            // The extension is handed to the Setter unresolved, so the property follows later
            // changes to that resource, including theme-variant switches.
            return new Setter(property, new DynamicResourceExtension(key));
        }
    }
}
