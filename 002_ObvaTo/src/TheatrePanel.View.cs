/*
 * Loads an XML view description into a ViewDescription object and can apply its panel-wide
 * settings to this panel. The root's attributes give the panel colours, and each child "Element"
 * node becomes an Element, with a default for every attribute that is missing. Small parsers turn
 * attribute strings into colours, enums, numbers, booleans and click functions, and bad input
 * falls back to the default value. ResolveLength later turns the stored coordinate strings into
 * pixels against the panel's size. GetElements reads a file and, when asked, copies the view
 * colours and the visualiser and sound graph settings into the panel's fields.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace ObvaTo
{
    public partial class Plugin
    {
        internal sealed partial class TheatrePanel : Control
        {
            /// <summary>
            /// What a view description file holds: the panel-wide colours and the elements in
            /// drawing order.
            /// </summary>
            internal sealed class ViewDescription
            {
                /// <summary>
                /// These initial values are what a missing or unreadable file yields, and
                /// ReadViewDescription passes the same values as fallbacks when the root lacks an
                /// attribute.
                /// </summary>
                public Color BackgroundColor = Color.Empty;
                public Color BackgroundFillColor = Color.Empty;
                public AspectStyle BackgroundAspectRatio = AspectStyle.ZoomFill;
                public Color BorderColor = Color.Empty;
                /// <summary>
                /// An empty array rather than null, so callers can loop over the result of a failed
                /// read without a check.
                /// </summary>
                public Element[] Elements = new Element[0];
            }

            /// <summary>
            /// Reads a view description:
            /// &lt;TheaterView backColor=".." backgroundFillColor=".." backgroundAspect=".." borderColor=".."&gt;
            ///   &lt;Element type="AlbumCover" name=".." x=".." y=".." width=".." height=".." .../&gt; ...
            /// &lt;/TheaterView&gt;
            /// Positions and sizes are pixels, negative positions count from the far edge, and
            /// "N%" is a share of the panel. A missing or unreadable file gives a view without
            /// elements.
            /// </summary>
            internal static ViewDescription ReadViewDescription(string filename)
            {
                ViewDescription view = new ViewDescription();
                XmlDocument document = new XmlDocument();

                // The existence check and Load share the try block, so a malformed or unreadable
                // file returns the empty view and no root attributes are read.
                try
                {
                    if (string.IsNullOrEmpty(filename) || !File.Exists(filename))
                        return view;

                    document.Load(filename);
                }
                catch (Exception)
                {
                    return view;
                }

                XmlElement root = document.DocumentElement;

                // GetAttribute returns an empty string for an absent attribute, and each parser
                // treats an empty string as "use the default".
                view.BackgroundColor = ParseColor(root.GetAttribute("backColor"), Color.Empty);
                view.BackgroundFillColor = ParseColor(root.GetAttribute("backgroundFillColor"), Color.Empty);
                view.BackgroundAspectRatio = ParseEnum(root.GetAttribute("backgroundAspect"), AspectStyle.ZoomFill);
                view.BorderColor = ParseColor(root.GetAttribute("borderColor"), Color.Empty);

                List<Element> elements = new List<Element>();

                // Only direct children whose tag is exactly "Element" are taken, and comments,
                // text and other tags are skipped. The list keeps document order, which is the
                // drawing order.
                foreach (XmlNode node in root.ChildNodes)
                {
                    XmlElement item = node as XmlElement;

                    if (item == null || item.Name != "Element")
                        continue;

                    // An element with a missing or unknown type is dropped entirely rather than
                    // kept with a placeholder type.
                    ElementType type = ParseEnum(item.GetAttribute("type"), ElementType.None);

                    if (type == ElementType.None)
                        continue;

                    Element element = new Element();

                    element.Id = type;
                    element.Name = item.GetAttribute("name");
                    // Attribute() separates absent from present-but-empty. If width is absent it
                    // becomes "100%", which gives the full extent. With width="" the value stays
                    // "", and ResolveLength turns that into 0.
                    element.X = Attribute(item, "x", "0");
                    element.Y = Attribute(item, "y", "0");
                    element.Width = Attribute(item, "width", "100%");
                    element.Height = Attribute(item, "height", "100%");
                    element.ForeColor = ParseColor(item.GetAttribute("foreColor"), Color.White);
                    element.ForeColor2 = ParseColor(item.GetAttribute("foreColor2"), Color.Empty);
                    element.BackColor = ParseColor(item.GetAttribute("backColor"), Color.Transparent);
                    element.BorderColor = ParseColor(item.GetAttribute("borderColor"), Color.Transparent);
                    element.FillColor = ParseColor(item.GetAttribute("fillColor"), Color.Empty);
                    element.Gamma = ParseDouble(item.GetAttribute("gamma"), 0);
                    element.GammaCorrected = ParseBool(item.GetAttribute("gammaCorrected"), false);
                    element.Flagged = ParseBool(item.GetAttribute("flagged"), false);
                    element.MinSize = ParseInt(item.GetAttribute("minSize"), 0);
                    element.MaxSize = ParseInt(item.GetAttribute("maxSize"), 0);
                    element.AspectRatio = ParseEnum(item.GetAttribute("aspect"), AspectStyle.Stretch);
                    element.Extras = ParseEnum(item.GetAttribute("extras"), ElementExtras.None);
                    element.Style = ParseEnum(item.GetAttribute("style"), ElementStyle.Round);
                    element.Text = item.GetAttribute("text");
                    element.FontName = Attribute(item, "font", "Arial");
                    element.FontSize = (float)ParseDouble(item.GetAttribute("fontSize"), 12);
                    element.FontStyle = ParseEnum(item.GetAttribute("fontStyle"), FontStyle.Regular);
                    element.TextAlign = ParseEnum(item.GetAttribute("align"), ContentAlignment.TopLeft);
                    element.VisibleTrigger = ParseEnum(item.GetAttribute("visibleTrigger"), VisibleTriggerType.None);
                    // Null marks "no icon", while icon="" keeps an empty string, so the two cases
                    // stay apart.
                    element.IconFile = (item.HasAttribute("icon") ? item.GetAttribute("icon") : null);
                    element.MouseOverOwner = ParseEnum(item.GetAttribute("mouseOverOwner"), ElementType.None);
                    // The autoSwitch interval is attached only to the single-click function, and
                    // double-click functions always get 0.
                    element.OnClick = ParseFunction(item.GetAttribute("onClick"), ParseInt(item.GetAttribute("autoSwitch"), 0));
                    element.OnDoubleClick = ParseFunction(item.GetAttribute("onDoubleClick"), 0);
                    element.ListIndex = ParseInt(item.GetAttribute("listIndex"), 0);
                    element.TrackList.RowMargin = ParseInt(item.GetAttribute("rowMargin"), 1);
                    element.AutoHide.Enabled = ParseBool(item.GetAttribute("autoHide"), false);
                    element.AutoHide.OpenOnLyrics = ParseBool(item.GetAttribute("openOnLyrics"), false);

                    // Multi-line text elements scroll in their own panel.
                    if (type == ElementType.Text && ParseBool(item.GetAttribute("multiLine"), false))
                        element.TextMultiLinePanel = new ScrollablePanel();

                    elements.Add(element);
                }

                view.Elements = elements.ToArray();

                return view;
            }

            /// <summary>
            /// Used where an explicitly empty attribute must not be replaced by the default.
            /// </summary>
            private static string Attribute(XmlElement item, string name, string defaultValue)
            {
                return (item.HasAttribute(name) ? item.GetAttribute(name) : defaultValue);
            }

            /// <summary>
            /// "PlayPause", or several steps "ToggleAutoHidePanel:Lyrics|ToggleAutoHidePanel:Info"
            /// whose target is the name of an auto-hide element (none = every panel).
            /// </summary>
            internal static FunctionDefinition ParseFunction(string value, int autoSwitchInterval)
            {
                FunctionDefinition function = new FunctionDefinition();
                List<FunctionAction> actions = new List<FunctionAction>();

                if (!string.IsNullOrEmpty(value))
                {
                    // For "ToggleAutoHidePanel:Lyrics|PlayPause" there are two steps. The first
                    // stores a case-insensitive hash of "Lyrics" as its target, and the second has
                    // no colon, so its target is 0. Splitting into at most two parts keeps any
                    // further colons inside the target text. A step with an unknown name is
                    // skipped while the others are kept.
                    foreach (string step in value.Split('|'))
                    {
                        string[] parts = step.Split(new char[] { ':' }, 2);
                        FunctionId id = ParseEnum(parts[0].Trim(), FunctionId.None);

                        if (id == FunctionId.None)
                            continue;

                        actions.Add(new FunctionAction
                        {
                            Id = id,
                            TargetId = (parts.Length < 2 || parts[1].Trim().Length == 0 ? 0 : StringComparer.OrdinalIgnoreCase.GetHashCode(parts[1].Trim()))
                        });
                    }
                }

                function.Actions = actions.ToArray();
                function.AutoSwitchInterval = autoSwitchInterval;

                return function;
            }

            /// <summary>
            /// "#RRGGBB", "#AARRGGBB" or a colour name; anything else gives the default.
            /// </summary>
            internal static Color ParseColor(string value, Color defaultValue)
            {
                if (string.IsNullOrEmpty(value))
                    return defaultValue;

                try
                {
                    // Only the nine-character "#AARRGGBB" form is parsed here. For example,
                    // "#80FF0000" becomes a half-transparent red, because the eight hex digits
                    // fill all 32 bits, alpha included. All other strings go to ColorTranslator,
                    // and any exception it throws returns the default.
                    if (value.StartsWith("#") && value.Length == 9)
                        return Color.FromArgb(int.Parse(value.Substring(1), NumberStyles.HexNumber));

                    return ColorTranslator.FromHtml(value);
                }
                catch (Exception)
                {
                    return defaultValue;
                }
            }

            private static T ParseEnum<T>(string value, T defaultValue) where T : struct
            {
                T result;

                // Replacing '|' with ',' lets flag combinations written "Bold|Italic" parse as
                // Bold, Italic, and names match regardless of case.
                if (string.IsNullOrEmpty(value) || !Enum.TryParse(value.Replace('|', ','), true, out result))
                    return defaultValue;

                return result;
            }

            private static int ParseInt(string value, int defaultValue)
            {
                int result;

                // Invariant culture makes the files read the same on every system locale, so "1.5"
                // is one and a half even where the comma is the decimal separator.
                return (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue);
            }

            private static double ParseDouble(string value, double defaultValue)
            {
                double result;

                return (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out result) ? result : defaultValue);
            }

            private static bool ParseBool(string value, bool defaultValue)
            {
                bool result;

                // Only "true" or "false" (any case) are accepted, so values such as "1" or "yes"
                // fall back to the default.
                return (bool.TryParse(value, out result) ? result : defaultValue);
            }

            /// <summary>
            /// One coordinate of the description against the panel's extent: "N" pixels, "-N"
            /// pixels from the far edge (positions only), "N%" a share of the extent.
            /// </summary>
            internal static int ResolveLength(string value, int extent, bool isPosition)
            {
                if (string.IsNullOrEmpty(value))
                    return 0;

                value = value.Trim();

                // With an extent of 800, "25%" gives 25 * 800 / 100 = 200. Math.Round rounds
                // halves to even, so "50%" of 333 gives 166.5, which becomes 166. A percentage
                // that does not parse gives 0.
                if (value.EndsWith("%"))
                    return (int)Math.Round(ParseDouble(value.Substring(0, value.Length - 1), 0) * extent / 100);

                int pixels = ParseInt(value, 0);

                // With an extent of 800, the position "-40" gives 760. For sizes (isPosition
                // false) the same text stays -40. Text that does not parse gives 0.
                if (isPosition && value.StartsWith("-"))
                    return extent + pixels;

                return pixels;
            }

            /// <summary>
            /// Reads the view's elements. When applyViewSettings is set, the panel also takes the
            /// view's colours and the visualiser and sound graph colours from its elements.
            /// </summary>
            private Element[] GetElements(string settingsFilename, bool applyViewSettings)
            {
                // When applyViewSettings is false the panel's fields are left untouched and only
                // the element array is returned.
                ViewDescription view = ReadViewDescription(settingsFilename);

                if (applyViewSettings)
                {
                    backgroundColor = view.BackgroundColor;
                    backgroundFillColor = view.BackgroundFillColor;
                    backgroundAspectRatio = view.BackgroundAspectRatio;
                    borderColor = view.BorderColor;
                    // Both flags are reset first, so loading a view without these elements turns
                    // them off rather than keeping the previous view's state.
                    showSpectrumVisualiser = false;
                    showSoundGraph = false;

                    foreach (Element element in view.Elements)
                    {
                        if (element.Id == ElementType.SpectrumVisualiser)
                            showSpectrumVisualiser = true;
                        else if (element.Id == ElementType.SoundGraph)
                        {
                            showSoundGraph = true;
                            soundGraphFg = element.ForeColor;
                            soundGraphFg2 = element.ForeColor2;
                            soundGraphBg = element.BackColor;
                            soundGraphBg2 = element.FillColor;
                            soundGraphBdr = element.BorderColor;
                        }
                    }
                }

                return view.Elements;
            }
        }
    }
}
