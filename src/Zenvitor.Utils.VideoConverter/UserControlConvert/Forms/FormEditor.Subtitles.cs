/*
 * Event handlers for the editor form's subtitle controls, which turn each control change into
 * settings on EditTask and then call RefreshPlayer to redraw the preview. Almost every handler
 * follows the same two-step rule. If EditTask.sub_info is null, it builds one from the subtitle
 * file named in txtSubtitleFile (when that file exists) and sets subtitle_stream to -1, or else
 * restores the conversion task's own subtitle_stream; the control's value is not written on that
 * call. Only once sub_info exists are the chosen values written into subtitle_params. Colours
 * carry an alpha taken from the transparency slider and are stored as ABGR strings.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Media.FFMpeg;
using Zenvitor.VideoConverter.Resources;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reactive.Linq;
using System.Windows.Forms;

using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Custom;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Model;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms {
  internal partial class FormEditor : FormBase {
    /// <summary>
    /// Lets the user pick an external subtitle file; setting the text box raises its TextChanged
    /// event, and the path reaches the task through txtSubtitleFile_TextChanged.
    /// </summary>
    private void btnSubtitleFileSelect_Click(object sender, EventArgs e) {
      // Keeps only the first chosen path and drops it if the file does not exist; the path is
      // written on the form's UI thread, and Take(1) ends the subscription after that one value.
      SupportedFormats.GetSubtitlesFilter(false)
                      .GetOpenFilePaths(false)
                      .Select(strings => strings.FirstOrDefault())
                      .Where(File.Exists)
                      .ObserveOn(new ControlSchedulerEx(this))
                      .Take(1)
                      .Subscribe(file => { this.txtSubtitleFile.Text = file; });
    }

    /// <summary>
    /// Shows a font dialog seeded with the last choice, saves the new font and colour on the
    /// button, updates the style combo's sample text, and writes the font fields into the subtitle
    /// parameters.
    /// </summary>
    private void btnSubtitleFontSelect_Click(object sender, EventArgs e) {
      Control button;

      if ((button = sender as Control) != null) {
        // The button's Tag holds the last font and colour as a tuple; it is null before the first
        // pick, so the dialog then opens with a 48-point sans-serif font in white.
        var userState = button.Tag as Tuple<Font, Color>;
        using (var dialog = new FontDialog {
          FontMustExist = true,
          ShowColor = true,
          AllowVerticalFonts = false,
          AllowScriptChange = false,
          Font = userState?.Item1 ?? new Font(FontFamily.GenericSansSerif, 48),
          Color = userState?.Item2 ?? Color.White
        }) {
          try {
            if (dialog.ShowDialog(this) == DialogResult.OK) {
              var font = dialog.Font;
              // Color.FromArgb(0xFF, ...) forces the picked colour to be fully opaque;
              // transparency is applied later from the slider, not from the dialog.
              var color = dialog.Color.IfDefaultThen(Color.White, Color.FromArgb(0xFF, dialog.Color));
              // The tuple stored here is read again by trackSubtitleTransparency_ValueChanged,
              // which rebuilds the primary colour with a new alpha.
              button.Tag = Tuple.Create(font, color);
              this.cmbSubtitleStyle.SampleTextFont = font;
              this.cmbSubtitleStyle.SampleTextColor = color;
              this.cmbSubtitleStyle.Invalidate();

              if (this.EditTask.sub_info == null) {
                if (File.Exists(this.txtSubtitleFile.Text)) {
                  var info = new FileInfo(this.txtSubtitleFile.Text);
                  this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
                  this.EditTask.subtitle_stream = -1;
                } else
                  this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
              } else {
                // The slider value is scaled to a 0–255 alpha and truncated, so a value of 100
                // gives 255 and a value of 50 gives 127.
                var alpha = (int)(this.trackSubtitleTransparency.Value * 2.55);
                this.EditTask.sub_info.subtitle_params.pPrimaryColour = Color.FromArgb(alpha, color).ToAbgrString();
                // Language ID 1033 (English, US) asks for the family's English name rather than a
                // localised one.
                this.EditTask.sub_info.subtitle_params.pFontname = font?.FontFamily.GetName(1033);
                // The point size is converted to pixels through the font unit's factor and written
                // with eight decimals in invariant culture; sizes of 1 or less become null.
                this.EditTask.sub_info.subtitle_params.pFontSize = font == null || font.Size <= 1 ? null : (font.Size * font.Unit.UnitToPixelFactors().X).ToString("F8", CultureInfo.InvariantCulture);
                // These style flags use -1 for on and 0 for off; a null font leaves each flag
                // null.
                this.EditTask.sub_info.subtitle_params.pBold = font == null ? null : font.Bold ? "-1" : "0";
                this.EditTask.sub_info.subtitle_params.pItalic = font == null ? null : font.Italic ? "-1" : "0";
                this.EditTask.sub_info.subtitle_params.pUnderline = font == null ? null : font.Underline ? "-1" : "0";
                this.EditTask.sub_info.subtitle_params.pStrikeOut = font == null ? null : font.Strikeout ? "-1" : "0";
              }

              this.RefreshPlayer();
            }
          } catch (ArgumentException ex) {
            AnotarLogger.Error("Subtitle: Select Font: ", ex);
          }
        }
      }
    }

    /// <summary>
    /// Builds the character-set drop-down again on each mouse press, so the check marks always
    /// reflect the code page currently held in the button's Tag.
    /// </summary>
    private void cmbSubtitleCharset_MouseDown(object sender, MouseEventArgs e) {
      ImageDropDownButton button;

      if ((button = sender as ImageDropDownButton) != null) {
        ICollection<SubtitleCharSet> collections = SubtitleCharSet.CharSets;

        if (!collections.IsNullOrEmpty()) {
          var items = collections.Select(charset => {
            // A charset with no encodings yields null and is removed by the Where filter after
            // StartWith.
            if (charset.Encodings.IsNullOrEmpty())
              return null;

            var subitems = charset.Encodings.Select(encoding => {
                                           // The encoding whose code page equals the button's Tag,
                                           // ignoring case, is shown checked.
                                           var item = new ToolStripMenuItem(encoding.Name) {
                                             Checked = string.Equals(encoding.CodecPage, Convert.ToString(button.Tag), StringComparison.OrdinalIgnoreCase)
                                           };

                                           item.Click += (o, args) => {
                                             // The code page is kept as a string in the Tag so the
                                             // next menu build can check the right item.
                                             button.Tag = encoding.CodecPage;
                                             if (this.EditTask.sub_info == null) {
                                               if (File.Exists(this.txtSubtitleFile.Text)) {
                                                 var info = new FileInfo(this.txtSubtitleFile.Text);
                                                 this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
                                                 this.EditTask.subtitle_stream = -1;
                                               } else
                                                 this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
                                             } else {
                                               int v;
                                               // A code page that does not parse as an integer is
                                               // stored as -1, the same value that the Auto item
                                               // uses.
                                               this.EditTask.sub_info.codec_page = int.TryParse(encoding.CodecPage, NumberStyles.Any, CultureInfo.InvariantCulture, out v) ? v : -1;
                                             }

                                             this.RefreshPlayer();
                                           };

                                           return item;
                                         })
                                        .Where(item => item != null)
                                        .ToArray();

            // A group's label comes from the language resources under "charset_" plus its key, and
            // the group is checked when any of its encodings is checked.
            var root = new ToolStripMenuItem(Languages.Get("charset_" + charset.Key, false), null, subitems) {
              Checked = subitems.OfType<ToolStripMenuItem>().Any(item => item.Checked)
            };
            return root;
          }).StartWith(new[] {
            new ToolStripMenuItem(Languages.Get("charset_auto", false), null,
              new EventHandler((o, args) => {
                // The Auto entry is placed first; choosing it stores "-1" both in the Tag and in
                // codec_page.
                button.Tag = "-1";
                if (this.EditTask.sub_info == null) {
                  if (File.Exists(this.txtSubtitleFile.Text)) {
                    var info = new FileInfo(this.txtSubtitleFile.Text);
                    this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
                    this.EditTask.subtitle_stream = -1;
                  } else
                    this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
                } else {
                  this.EditTask.sub_info.codec_page = -1;
                }

                this.RefreshPlayer();
              })) {
              Checked = string.Equals("-1", Convert.ToString(button.Tag), StringComparison.OrdinalIgnoreCase)
            }
          }).Where(item => item != null).ToArray();

          var menu = new ContextMenuStrip {
            Font = Fonts.Font12
          };
          menu.Items.AddRange(items);
          // Clearing DropDownMenu on close means the next mouse press builds a new menu instead of
          // reusing this one.
          menu.Closed += (o, args) => { button.DropDownMenu = null; };
          button.DropDownMenu = menu;
        }
      }
    }

    /// <summary>
    /// Keeps EditTask in step with the subtitle path: an existing file replaces the source path, or
    /// creates sub_info, and selects external subtitles with stream -1.
    /// </summary>
    private void txtSubtitleFile_TextChanged(object sender, EventArgs e) {
      TextBox textBox;

      if ((textBox = sender as TextBox) != null) {
        if (File.Exists(textBox.Text)) {
          var info = new FileInfo(textBox.Text);
          if (this.EditTask.sub_info == null) {
            this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
          } else {
            this.EditTask.sub_info.subtitles_path = info.FullName;
          }

          this.EditTask.subtitle_stream = -1;
        } else {
          // A missing or empty path removes the external subtitle settings completely and returns
          // to the conversion task's embedded subtitle stream.
          this.EditTask.sub_info = null;
          this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
        }

        this.RefreshPlayer();
      }
    }

    private void btnSubtitleSearch_Click(object sender, EventArgs e) {
      // The search term is the source file name without its extension; with no conversion task or
      // a blank name, nothing is opened.
      var name = Path.GetFileNameWithoutExtension(this.ConversionTask?.FileInfo.Name);

      // Spaces become '+' so the name fits the query path of the subtitle search page that opens.
      if (!string.IsNullOrWhiteSpace(name))
        ("http://www.opensubtitles.org/search2/sublanguageid-all/moviename-" + name.Replace(' ', '+')).OpenUrl();
    }

    /// <summary>
    /// Applies a preset colour style to the outline, shadow and border settings, using the current
    /// transparency.
    /// </summary>
    private void cmbSubtitleStyle_SelectedItemChanged(object sender, DataChangedEventArgs<SubtitleStyleColors> e) {
      if (this.EditTask.sub_info == null) {
        if (File.Exists(this.txtSubtitleFile.Text)) {
          var info = new FileInfo(this.txtSubtitleFile.Text);
          this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
          this.EditTask.subtitle_stream = -1;
        } else
          this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
      } else {
        var colors = e.NewData;
        // Border style "3" paints the outline colour as an opaque box, so it takes the style's
        // back colour; style "1" uses the border colour; any other style falls back to black.
        var outlinecolor = colors.ParamsBorderStyle == "3"
                             ? colors.TextBackColor
                             : colors.ParamsBorderStyle == "1"
                                 ? colors.TextBorderColor
                                 : Color.Empty;
        var alpha = (int)(this.trackSubtitleTransparency.Value * 2.55);
        // An empty style writes a null outline colour rather than black.
        this.EditTask.sub_info.subtitle_params.pOutlineColour = colors.IsEmpty
                                                                  ? null
                                                                  : Color.FromArgb(alpha,
                                                                                   outlinecolor == Color.Empty ? Color.Black : outlinecolor)
                                                                         .ToAbgrString();
        // With no shadow colour this writes an empty string, not null, unlike the outline colour
        // above.
        this.EditTask.sub_info.subtitle_params.pBackColour = colors.IsEmpty || colors.TextShadowColor == Color.Empty ? string.Empty : Color.FromArgb(alpha, colors.TextShadowColor).ToAbgrString();
        this.EditTask.sub_info.subtitle_params.pBorderStyle = colors.ParamsBorderStyle;
        this.EditTask.sub_info.subtitle_params.pOutLine = colors.ParamsOutLine;
        this.EditTask.sub_info.subtitle_params.pShadow = colors.ParamsShadow;
      }

      this.RefreshPlayer();
    }

    /// <summary>
    /// Alpha is part of each stored colour string, so a new transparency means the primary, outline
    /// and back colours must all be rebuilt.
    /// </summary>
    private void trackSubtitleTransparency_ValueChanged(object sender, EventArgs e) {
      Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar trackbar;

      if ((trackbar = sender as Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar) != null) {
        if (this.EditTask.sub_info == null) {
          if (File.Exists(this.txtSubtitleFile.Text)) {
            var info = new FileInfo(this.txtSubtitleFile.Text);
            this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
            this.EditTask.subtitle_stream = -1;
          } else
            this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
        } else {
          var button = this.btnSubtitleFontSelect.Tag as Tuple<Font, Color>;
          // Before any font has been picked, the primary colour defaults to white.
          var color = button == null ? Color.White : button.Item2.IfDefaultThen(Color.White);
          var colors = this.cmbSubtitleStyle.SelectedItem;
          var outlinecolor = colors.ParamsBorderStyle == "3"
                               ? colors.TextBackColor
                               : colors.ParamsBorderStyle == "1"
                                   ? colors.TextBorderColor
                                   : Color.Empty;
          // This uses the same 2.55 scaling as the other handlers, so a slider value of 40 gives
          // alpha 102.
          var alpha = (int)(trackbar.Value * 2.55);
          this.EditTask.sub_info.subtitle_params.pPrimaryColour = Color.FromArgb(alpha, color).ToAbgrString();
          this.EditTask.sub_info.subtitle_params.pOutlineColour = colors.IsEmpty
                                                                    ? null
                                                                    : Color.FromArgb(alpha,
                                                                                     outlinecolor == Color.Empty ? Color.Black : outlinecolor)
                                                                           .ToAbgrString();
          this.EditTask.sub_info.subtitle_params.pBackColour = colors.IsEmpty || colors.TextShadowColor == Color.Empty ? string.Empty : Color.FromArgb(alpha, colors.TextShadowColor).ToAbgrString();
        }

        this.RefreshPlayer();
      }
    }

    /// <summary>
    /// Sets the subtitles' vertical margin from the position slider.
    /// </summary>
    private void trackSubtitlePosition_ValueChanged(object sender, EventArgs e) {
      Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar trackbar;

      if ((trackbar = sender as Zenvitor.Utils.VideoConverter.Controls.Custom.TrackBar) != null) {
        if (this.EditTask.sub_info == null) {
          if (File.Exists(this.txtSubtitleFile.Text)) {
            var info = new FileInfo(this.txtSubtitleFile.Text);
            this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
            this.EditTask.subtitle_stream = -1;
          } else
            this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
        } else {
          // A slider value of 0 is written as a margin of 4 rather than 0; any other value is
          // written as its plain integer text.
          this.EditTask.sub_info.subtitle_params.pMarginV = trackbar.Value == 0 ? "4" : trackbar.Value.ToString("D", CultureInfo.InvariantCulture);
        }

        this.RefreshPlayer();
      }
    }

    /// <summary>
    /// Sets the vertical placement of the subtitles from the radio button's Tag.
    /// </summary>
    private void rdbtnSubtitlePositions_CheckedChanged(object sender, EventArgs e) {
      ImageRadioButton button;

      // CheckedChanged also fires on the button being unchecked, so only the newly checked one is
      // acted on.
      if ((button = sender as ImageRadioButton) != null && button.Checked) {
        var tag = Convert.ToString(button.Tag);

        if (this.EditTask.sub_info == null) {
          if (File.Exists(this.txtSubtitleFile.Text)) {
            var info = new FileInfo(this.txtSubtitleFile.Text);
            this.EditTask.sub_info = this.GetTaskSubtitleInfo(info.FullName);
            this.EditTask.subtitle_stream = -1;
          } else
            this.EditTask.subtitle_stream = this.ConversionTask.Task.subtitle_stream;
        } else {
          // The alignment code starts at 2 (bottom centre) and adds 4 for "top" or 8 for "middle",
          // giving 2, 6 or 10; any other tag stays at 2.
          this.EditTask.sub_info.subtitle_params.pAlignment = (2 +
                                                               (string.Equals(tag, "top", StringComparison.OrdinalIgnoreCase) ? 4 : 0) +
                                                               (string.Equals(tag, "middle", StringComparison.OrdinalIgnoreCase) ? 8 : 0)).ToString("D",
                                                                                                                                                   CultureInfo.InvariantCulture);
        }

        this.RefreshPlayer();
      }
    }

  }
}
