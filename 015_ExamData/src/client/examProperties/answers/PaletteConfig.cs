/*
 * Drawing-palette settings: a list of palette colours, default pen and background colours, a
 * default font, a block size and the enabled draw modes. Most setters, and AddColor and
 * RemoveColor, raise ConfigChanged so listeners can refresh, but edits made directly through the
 * PaletteColors or EnabledDrawModes lists raise nothing. XmlSerialize writes everything as
 * attributes of one PaletteConfig element, and PopulateFromXmlSerializer reads them back, firing
 * ConfigChanged for block size, default colours and font but not for the palette list or the draw
 * modes.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using utils;
using System.Xml;
using System.Text;

namespace examdata.client.examProperties.answers
{
    public class PaletteConfig : ITaltetraSerializer
    {
        /// <summary>
        /// Shared static defaults that SetDefaultPalette appends, with Black first and White
        /// second.
        /// </summary>
        protected static List<Color> ToolBarColors = new List<Color>(new Color[] { Color.Black, Color.White, Color.DarkBlue, Color.Blue, Color.DarkRed, Color.Red, Color.DarkCyan, Color.Cyan, Color.Yellow, Color.Gray, Color.Green });

        private Color _DefaultForeColor;
        private Color _DefaultBackColor;

        private List<Color> _PaletteColors = new List<Color>();

        /// <summary>
        /// Starts at 32 by 32 until it is set or loaded.
        /// </summary>
        private Size _blockSize = new Size(32, 32);

        public const string XML_ClassTag = "PaletteConfig";
        public const string XML_BlockTag = "BlockSize";
        public const string XML_ColorsTag = "Colors";
        public const string XML_BackgroundTag = "Background";
        public const string XML_ForegroundTag = "ForegroundColor";
        public const string XML_DrawModesTag = "EnabledDrawModes";
        public const string XML_DefaultFontTag = "DefaultFont";

        //Constructor
        public PaletteConfig() : base()
        {
            // New configs start with Eraser and Pen enabled; fill stays off until FillEnabled or
            // SetDefaultPalette adds it.
            _EnabledDrawModes = new List<DrawType>();
            _EnabledDrawModes.Add(DrawType.Eraser);
            _EnabledDrawModes.Add(DrawType.Pen);
        }

        //Event that students can register onto for when config changes
        public event EventHandler ConfigChanged;

        //Fire ConfigChanged()
        private void FireConfigChanged()
        {
            // The event is null when nobody has subscribed, so it is checked before raising.
            if (ConfigChanged != null)
            {
                ConfigChanged(this, new EventArgs());
            }
        }

        public void AddColor(Color c)
        {
            // Adding a colour again moves it to the end instead of duplicating it. List.Contains
            // uses Color.Equals, which also compares named-colour state, so Color.Red and
            // Color.FromArgb(255,0,0) are both kept.
            if (_PaletteColors.Contains(c))
            {
                _PaletteColors.Remove(c);
            }
            _PaletteColors.Add(c);
            FireConfigChanged();
        }

        public void RemoveColor(Color c)
        {
            // A palette of two or fewer colours is never shrunk by this method.
            if (_PaletteColors.Count < 3)
            { return; }

            int idxOfColor = -1;
            int selectedIdx = 0;
            
            // Matches by ARGB value, so a named colour and an equal FromArgb colour count as the
            // same; only the first match is removed, and the event fires only when something was
            // removed.
            foreach (Color modColor in _PaletteColors)
            {
                if (modColor.ToArgb() == c.ToArgb())
                {
                    idxOfColor = selectedIdx;
                    break;
                }
                selectedIdx++;
            }

            if (idxOfColor != -1)
            {
                _PaletteColors.RemoveAt(idxOfColor);
                FireConfigChanged();
            }
        }

        /// <summary>
        /// Number of palette colours in config
        /// </summary>
        public int NumOfPaletteColors
        {
            get
            {
                return _PaletteColors.Count;
            }
        }

        /// <summary>
        /// Palette colours in config
        /// </summary>
        public List<Color> PaletteColors
        {
            get
            {
                // Returns the live list, so edits through it change the palette without raising
                // ConfigChanged.
                return _PaletteColors;
            }
        }

        /// <summary>
        /// Pen Colour (this.ForeColor)
        /// </summary>
        public Color DefaultForeColor
        {
            get
            {
                return _DefaultForeColor;
            }
            set
            {
                _DefaultForeColor = value;
                FireConfigChanged();
            }
        }

        /// <summary>
        /// Background Colour
        /// </summary>
        public Color DefaultBackColor
        {
            get
            {
                return _DefaultBackColor;
            }
            set
            {
                _DefaultBackColor = value;
                FireConfigChanged();
            }
        }

        public enum DrawType
        {
            Pen = 1,
            Fill = 2,
            Eraser = 3
        }

        //DrawTypes enabled
        private List<DrawType> _EnabledDrawModes;

        /// <summary>
        /// Collection of draw modes enabled in the palette
        /// </summary>
        public List<DrawType> EnabledDrawModes
        {
            get { return _EnabledDrawModes; }
            set
            {
                // Keeps the caller's list itself, so later edits to that list change the enabled
                // modes without an event.
                _EnabledDrawModes = value;

                List<DrawType> tempList = new List<DrawType>();
                foreach (DrawType dt in _EnabledDrawModes)
                {
                    var querie = _EnabledDrawModes.FindAll(dm => dt == dm);
                    if (querie.Count > 1)
                    {
                        if (!_EnabledDrawModes.Contains(dt))
                        {
                            tempList.Add(dt);
                        }
                    }
                }

                FireConfigChanged();
            }
        }

        private Font _DefaultFont;

        /// <summary>
        /// Default font
        /// </summary>
        public Font DefaultFont
        {
            get
            {
                return _DefaultFont;
            }
            set
            {
                _DefaultFont = value;
                FireConfigChanged();
            }
        }

        /// <summary>
        /// Determines whether fill is enabled or not
        /// </summary>
        public bool FillEnabled
        {
            get
            {
                // True only when the list exists and contains Fill.
                return (EnabledDrawModes != null && EnabledDrawModes.Count > 0 && EnabledDrawModes.Contains(DrawType.Fill));
            }
            set
            {
                if (_EnabledDrawModes == null)
                {
                    _EnabledDrawModes = new List<DrawType>();
                }

                // Fill is added only when it is absent, so this setter never adds a second Fill;
                // the event is raised even when nothing changed.
                if (!_EnabledDrawModes.Contains(DrawType.Fill) && value == true)
                {
                    _EnabledDrawModes.Add(DrawType.Fill);
                }
                else if (_EnabledDrawModes.Contains(DrawType.Fill) && value == false)
                {
                    _EnabledDrawModes.Remove(DrawType.Fill);
                }

                if (ConfigChanged != null)
                    ConfigChanged(this, new EventArgs());
            }

        }

        /// <summary>
        /// Determines whether text is enabled or not
        /// </summary>
        public bool TextEnabled
        {
            get
            {
                return false;
            }
            set
            {
                if (_EnabledDrawModes == null)
                {
                    _EnabledDrawModes = new List<DrawType>();
                }
            }
        }

        /// <summary>
        /// Sets default palette
        /// </summary>
        public void SetDefaultPalette()
        {
            // Appends the defaults to any existing colours, so indices 0 and 1 are Black and White
            // only if the palette was empty; otherwise they pick the first colours already there.
            // ConfigChanged fires four times in this call: once for each default colour, once from
            // FillEnabled and once at the end.
            PaletteColors.AddRange(PaletteConfig.ToolBarColors);
            this.DefaultBackColor = PaletteColors[1];
            this.DefaultForeColor = PaletteColors[0];
            FillEnabled = true;
            TextEnabled = true;
            FireConfigChanged();
        }

        /// <summary>
        /// Dimension of block - Default is 32x32
        /// </summary>
        public Size BlockSize
        {
            get
            {
                return _blockSize;
            }
            set
            {
                _blockSize = value;
                FireConfigChanged();
            }
        }

        public void XmlSerialize(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            // Block size is written as width,height, for example "32,32".
            writer.WriteAttributeString(XML_BlockTag, String.Format("{0}{1}{2}", BlockSize.Width, ',', BlockSize.Height));
            SerializeHelper.XMLSerializeColorArrayAsAttrib(_PaletteColors.ToArray(), XML_ColorsTag, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(DefaultBackColor, XML_BackgroundTag, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(DefaultForeColor, XML_ForegroundTag, writer);

            StringBuilder sb = new StringBuilder();
            // Draw modes are written by enum name, for example "Eraser,Pen"; an empty list gives
            // an empty attribute.
            foreach (DrawType dt in EnabledDrawModes)
            {
                if (sb.Length > 0)
                {
                    sb.Append(',');
                }
                sb.Append(dt.ToString());
            }
            writer.WriteAttributeString(XML_DrawModesTag, sb.ToString());
            SerializeHelper.XMLSerializeFontAsAttrib(DefaultFont, XML_DefaultFontTag, writer);
            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Nothing is read unless the reader sits on the PaletteConfig element itself and that
            // element has attributes.
            if (reader.Name == XML_ClassTag && reader.HasAttributes)
            {
                while ((reader.MoveToNextAttribute()))
                {
                    string name = reader.Name;
                    switch (name)
                    {
                        case XML_BlockTag:
                            // A value without a comma throws IndexOutOfRangeException and a
                            // non-number throws FormatException, which stops the load.
                            String[] tmpStr = reader.Value.Split(',');
                            BlockSize = new Size(int.Parse(tmpStr[0]), int.Parse(tmpStr[1]));
                            break;

                        case XML_ColorsTag:
                            // Loaded colours are added after those already in the palette without
                            // raising ConfigChanged.
                            _PaletteColors.AddRange(utils.SerializeHelper.XMLDeserializeColorArrayFromString(reader.Value));
                            break;

                        case XML_BackgroundTag:
                            DefaultBackColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                            break;

                        case XML_ForegroundTag:
                            DefaultForeColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                            break;

                        case XML_DrawModesTag:
                            var tmpArr = reader.Value.Split(',');

                            if (tmpArr == null || tmpArr.Length == 0) break;
                            // An empty attribute splits to a single empty string, which is skipped
                            // below, so the list is left cleared with no modes enabled.
                            EnabledDrawModes.Clear();
                            foreach (string strDtType in tmpArr)
                            {

                                // IsDefined with a string matches enum names exactly, so numeric
                                // or differently cased entries are skipped instead of reaching
                                // Enum.Parse.
                                if (Enum.IsDefined(typeof(DrawType), strDtType))
                                {
                                    DrawType valueParsed = (DrawType)Enum.Parse(typeof(DrawType), strDtType);
                                    EnabledDrawModes.Add(valueParsed);
                                }
                            }

                            break;
                        case XML_DefaultFontTag:
                            DefaultFont = utils.SerializeHelper.XMLDeserializeFontFromSz(reader.Value);
                            break;
                    }

                }
                // Moves the reader back from the attribute list to the element so that the
                // caller's next Read continues normally.
                reader.MoveToElement();
            }

        }

        internal PaletteConfig Clone()
        {
            // Fields are copied directly, bypassing the setters, so cloning raises no
            // ConfigChanged; the clone has no subscribers, shares the same Font object, and its
            // lists go through StaticValues.DeepCopy in place of the constructor's default modes.
            return new PaletteConfig()
            {
                _blockSize = this._blockSize,
                _DefaultBackColor = this._DefaultBackColor,
                _DefaultFont = this._DefaultFont,
                _DefaultForeColor = this._DefaultForeColor,
                _EnabledDrawModes = StaticValues.DeepCopy(this._EnabledDrawModes),
                _PaletteColors = StaticValues.DeepCopy(this._PaletteColors),
            };
        }
    }
}
