/*
 * Draws a WPF vector preview of a print layout as a DrawingImage: sheets of 210 by 297 units (297
 * by 210 when landscape) stacked diagonally and grouped by copy count and collation. LogoutTag is
 * the entry point. It places pages through AddPage, which calls CreatePage for each numbered page.
 * CreatePage draws the page outline, then one of three contents: a single icon with text lines, a
 * grid of sub-pages drawn through CreateSubPage, or a columns-by-rows label. It then adds a number
 * badge. CreateSubPage briefly overwrites the record's frame, copy and grid fields and then
 * restores them, so what CreatePage draws depends on those fields at the moment it runs.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using Utils.Gfx;
using Utils;

namespace PrintConductor.Records
{
	internal class RegStatusRecord
	{
		/// <summary>
		/// Sheet width and height, set by the constructor from the landscape flag; all page
		/// geometry below is laid out relative to them.
		/// </summary>
		internal double w;
		internal double h;
		/// <summary>
		/// m_OneColor holds the landscape flag, m_Fluent the grayscale flag, m_GlassFrame the
		/// plain-page flag and m_WpfColor the collate flag.
		/// </summary>
		private bool m_OneColor;
		private bool m_Fluent;
		private bool m_GlassFrame;
		private bool m_WpfColor;
		/// <summary>
		/// Private and never reassigned, so the portrait substitution in CreatePage's grid branch
		/// depends only on m_OneColor.
		/// </summary>
		private bool m_Editor = true;
		private int numCopies;
		private int numColumns;
		private int numRows;

		internal RegStatusRecord(bool landscape, bool grayscale, bool plainPage, int copies, bool collate, int columns, int rows)
		{
			m_OneColor = landscape;
			m_Fluent = grayscale;
			m_GlassFrame = plainPage;
			numCopies = copies;
			m_WpfColor = collate;
			numColumns = columns;
			numRows = rows;
			// Landscape puts the long side horizontal: 297 by 210, against 210 by 297 otherwise.
			if (landscape)
			{
				w = 297;
				h = 210.0;
			}
			else
			{
				w = 210;
				h = 297.0;
			}
		}

		/// <summary>
		/// Later children are drawn over earlier ones, so each stack is added from page 3 down to
		/// page 1 and the lowest page ends up in front; every page is shifted by whole multiples of
		/// width and height to make the stack step diagonally.
		/// </summary>
		internal DrawingImage LogoutTag()
		{
			var dg = new DrawingGroup();

			// Portrait example: width = 210 / 5.8 ≈ 36.2 and height = 297 / 5.8 ≈ 51.2, so a
			// three-page stack spans about 72.4 extra units across and 102.4 down.
			var width = w / 5.8;
			var height = h / 5.8;
			// ox is where the second collated stack starts: one full stack width (w + 2·width)
			// plus a gap of w/5, so portrait gives 210 + 72.4 + 42 ≈ 324.4.
			var ox = w + width * 2 + w / 5;

			if (numCopies > 1)
			{
				// Collated copies show two complete 3-2-1 stacks side by side.
				if (m_WpfColor)
				{
					AddPage(3, width * 2, 0, ref dg);
					AddPage(2, width, height, ref dg);
					AddPage(1, 0, height * 2, ref dg);

					AddPage(3, ox + width * 2, 0, ref dg);
					AddPage(2, ox + width, height, ref dg);
					AddPage(1, ox, height * 2, ref dg);
				}
				else
				{
					// Uncollated copies show three two-sheet stacks, one per page number; a
					// two-sheet stack has only one offset step, so its pitch ox2 is narrower than
					// ox (portrait ≈ 288.2).
					var ox2 = w + width + w / 5;
					AddPage(1, width, 0, ref dg);
					AddPage(1, 0, height, ref dg);

					AddPage(2, ox2 + width, 0, ref dg);
					AddPage(2, ox2, height, ref dg);

					AddPage(3, ox2 * 2 + width, 0, ref dg);
					AddPage(3, ox2 * 2, height, ref dg);
				}
			}
			else
			{
				// A single copy draws one 3-2-1 stack at the origin.
				AddPage(3, width * 2, 0, ref dg);
				AddPage(2, width, height, ref dg);
				AddPage(1, 0, height * 2, ref dg);
			}

			return new DrawingImage(dg);
		}

		/// <summary>
		/// Builds one page at the origin in w by h units. The grid counts pick the content branch,
		/// and pageNumber picks the icon (sign ignored) and whether a number badge is drawn
		/// (positive only).
		/// </summary>
		private DrawingGroup CreatePage(int pageNumber)
		{
			// The folded corner runs from two-thirds across the top edge to a quarter of the way
			// down the right edge; portrait gives bx = 140 and by = 74.25.
			var bx = w / 3 * 2;
			var by = h / 4;

			var dg = new DrawingGroup();

			// A plain page is a gray-bordered white rectangle; any other page gets an outline with
			// a turned-down top-right corner.
			if (m_GlassFrame)
				dg.Children.Add(
					new GeometryDrawing(
						Brushes.White,
						new Pen(Brushes.Gray, 2),
						new RectangleGeometry(new Rect(0, 0, w, h))
					)
				);
			else
			{
				// The outline runs down the left edge, along the bottom and up to by, then traces
				// the triangle (bx,0), (bx,by), (w,by), so the pen strokes both the cut edge and
				// the fold lines.
				var fig1 = new PathFigure
				{
					IsClosed = true,
					StartPoint = new System.Windows.Point(0, 0)
				};
				fig1.Segments.Add(new LineSegment { Point = new System.Windows.Point(0, h) });
				fig1.Segments.Add(new LineSegment { Point = new System.Windows.Point(w, h) });
				fig1.Segments.Add(new LineSegment { Point = new System.Windows.Point(w, by) });
				fig1.Segments.Add(
					new LineSegment
					{
						Point = new System.Windows.Point(bx, 0),
						IsSmoothJoin = true
					}
				);
				fig1.Segments.Add(new LineSegment { Point = new System.Windows.Point(bx, by) });
				fig1.Segments.Add(
					new LineSegment
					{
						Point = new System.Windows.Point(w, by),
						IsSmoothJoin = true
					}
				);
				fig1.Segments.Add(new LineSegment { Point = new System.Windows.Point(bx, 0) });

				var pg1 = new PathGeometry
				{
					FillRule = FillRule.Nonzero
				};
				pg1.Figures.Add(fig1);

				dg.Children.Add(
					new GeometryDrawing(
						Brushes.White,
						new Pen(Brushes.Gray, 2),
						pg1
					)
				);

				// fig2 is that triangle alone, used only as a clip so the five light-gray bars
				// below appear just inside the folded flap.
				var fig2 = new PathFigure
				{
					IsClosed = true,
					StartPoint = new System.Windows.Point(w, by)
				};
				fig2.Segments.Add(new LineSegment { Point = new System.Windows.Point(bx, 0) });
				fig2.Segments.Add(new LineSegment { Point = new System.Windows.Point(bx, by) });
				fig2.Segments.Add(new LineSegment { Point = new System.Windows.Point(w, by) });

				var pg2 = new PathGeometry();
				pg2.Figures.Add(fig2);
				var dg1 = new DrawingGroup
				{
					ClipGeometry = pg2
				};

				for (var i = 0; i < 5; i++)
				{
					// The bars start at w/1.36 (about 154 units on a portrait sheet) and step 8
					// units apart; a landscape sheet uses shorter bars.
					var clipDrawing = new GeometryDrawing
					{
						Geometry = new RectangleGeometry(new Rect(w / 1.36 + i * 8, 1, 3, m_OneColor ? 44.11764705882353 : 60)),
						Brush = Brushes.LightGray
					};
					dg1.Children.Add(clipDrawing);
				}

				dg.Children.Add(dg1);
			}

			// A 1x1 layout draws one icon plus text lines; counts of zero or below also land here.
			if (numColumns <= 1 && numRows <= 1)
			{
				var geom = dg.Children;
				// Negative numbers come from grid sub-pages and map to the same icons as their
				// positive counterparts; 0, or anything beyond ±3, throws.
				switch (pageNumber)
				{
					case -3: geom.Add(CreateBarIcon(20, 20)); break;
					case -2: geom.Add(CreatePieIcon(20, 20)); break;
					case -1: geom.Add(CreatePictureIcon(20, 20)); break;

					case 1: geom.Add(CreatePictureIcon(20, 20)); break;
					case 2: geom.Add(CreatePieIcon(20, 20)); break;
					case 3: geom.Add(CreateBarIcon(20, 20)); break;

					default:
						throw new ArgumentOutOfRangeException(nameof(pageNumber));
				}

				// The text lines are 3 units tall at an 8-unit pitch from y = 100. The 22 portrait
				// lines end at 271 of 297, and the 11 landscape lines end at 183 of 210.
				for (var i = 0; i < (m_OneColor ? 11 : 22); i++)
				{
					var seg = new GeometryDrawing
					{
						Geometry = new RectangleGeometry(new Rect(20, 100 + i * 8, w - 40, 3)),
						Brush = Brushes.LightGray
					};
					dg.Children.Add(seg);
				}
			}
			else if (numColumns <= 3 && numRows <= 3)
			{
				DrawingGroup dg2;
				// On a plain page the cells go straight into dg. Otherwise they go into dg2, which
				// is clipped to the page minus the folded corner (down to by + 2, left to bx − 1),
				// so no cell covers the flap.
				if (m_GlassFrame)
					dg2 = dg;
				else
				{
					dg2 = new DrawingGroup
					{
						ClipGeometry = Geometry.Parse(
							string.Concat(
								"M0,0 V",
								DestroyTag(h),
								" H",
								DestroyTag(w),
								" V",
								DestroyTag(by + 2),
								" H",
								DestroyTag(bx - 1),
								" V0 Z")
						)
					};
				}

				// Cells fill the page inside a 10% margin on each side. The gap is first taken as
				// a fifth of a cell, then recomputed so that cells plus gaps exactly fill the
				// inner size. Portrait with 2 columns: inner width 168, cw = 84, gap 16.8, cw =
				// 67.2, gap = (168 − 134.4) / 1 = 33.6.
				var margin = w / 10;
				var margin2 = h / 10;
				var width = w - margin * 2;
				var height = h - margin2 * 2;
				var cw = width / numColumns;
				var ch = height / numRows;
				var spacingx = numColumns == 1 ? 0 : cw / 5;
				var spacingy = numRows == 1 ? 0 : ch / 5;
				cw -= spacingx;
				ch -= spacingy;
				spacingx = numColumns == 1 ? 0 : (width - cw * numColumns) / (numColumns - 1);
				spacingy = numRows == 1 ? 0 : (height - ch * numRows) / (numRows - 1);
				var cy = margin2;
				// On a landscape sheet the cells are drawn by a portrait copy of this record, so
				// each cell shows an upright page; otherwise this record draws them itself.
				var rg = m_OneColor && m_Editor ? new RegStatusRecord(false, m_Fluent, m_GlassFrame, numCopies, m_WpfColor, numColumns, numRows) : this;
				// state cycles 1, 2, 3 across the cells row by row and is passed negated, so the
				// icons rotate picture, pie, bar and the cells get no number badge.
				var state = 1;
				for (var i = 0; i < numRows; i++)
				{
					var cx = margin;
					for (var j = 0; j < numColumns; j++)
					{
						dg2.Children.Add(rg.CreateSubPage(cx, cy, cw, ch, -state));
						cx += cw + spacingx;
						if (++state == 4) state = 1;
					}
					cy += ch + spacingy;
				}

				// When dg2 is dg the cells are already in place, so dg2 is added only in the
				// clipped case.
				if (!m_GlassFrame)
					dg.Children.Add(dg2);
			}
			else
			{
				// A grid with more than 3 columns or rows becomes a centred label such as "4x2" in
				// 48-point text, over a disc whose radius is two-thirds of the text width; the
				// disc is added first so the text lies on top.
				var ft = new FormattedText(string.Format("{0}x{1}", numColumns, numRows), CultureInfo.CurrentCulture,
					FlowDirection.LeftToRight, new Typeface("Segoe UI"), 48, Brushes.Black);

				var gd1 = new GeometryDrawing
				{
					Geometry = ft.BuildGeometry(new System.Windows.Point((w - ft.Width) / 2, (h - ft.Height) / 2)),
					Brush = m_Fluent ? Brushes.White : Func.ToSolidColorBrush(0xFF444444)
				};

				var size = ft.Width / 3 * 2;
				var gd2 = new GeometryDrawing
				{
					Geometry = new EllipseGeometry(new System.Windows.Point(w / 2, h / 2), size, size),
					Brush = m_Fluent ? Func.ToSolidColorBrush(0xFF777777) : Func.ToSolidColorBrush(0xFFB5E4FF)
				};

				dg.Children.Add(gd2);
				dg.Children.Add(gd1);
			}

			// The badge is a white disc with radius half the text height, centred behind the
			// number, which is placed 32 units from the right edge and 53 from the bottom.
			if (pageNumber > 0)
			{
				var ft = new FormattedText(string.Format("{0}", pageNumber), CultureInfo.CurrentCulture,
					FlowDirection.LeftToRight, new Typeface("Segoe UI"), 26, Brushes.Black);

				var size = ft.Height / 2;
				var gd1 = new GeometryDrawing
				{
					Geometry = new EllipseGeometry(new System.Windows.Point(w - 32 + ft.Width / 2, h - 53 + ft.Height / 2), size, size),
					Brush = Brushes.White
				};
				dg.Children.Add(gd1);
				var gd2 = new GeometryDrawing
				{
					Geometry = ft.BuildGeometry(new System.Windows.Point(w - 32, h - 53)),
					Brush = Func.ToSolidColorBrush(0xFF555555)
				};
				dg.Children.Add(gd2);
			}

			return dg;
		}

		/// <summary>
		/// MakeProportionalSize adjusts width and height against w and h. The scale then maps the
		/// full page onto that size, and the translation centres it in the box by half the leftover
		/// space on each axis.
		/// </summary>
		private DrawingGroup CreateSubPage(double x, double y, double width, double height, int pageNumber)
		{
			var boxWidth = width;
			var boxHeight = height;
			GfxExtensions.MakeProportionalSize(ref width, ref height, w, h);

			var tg = new TransformGroup();
			tg.Children.Add(new ScaleTransform(width / w, height / h));
			tg.Children.Add(new TranslateTransform(x + (boxWidth - width) / 2, y + (boxHeight - height) / 2));

			var dg = new DrawingGroup { Transform = tg };

			// The fields are saved and then forced to a plain single-copy 1x1 page, so CreatePage
			// takes its icon branch and cannot nest another grid. They are restored afterwards
			// because the same record, possibly the caller itself, draws the remaining cells.
			bool plainPage = m_GlassFrame;
			int copies = numCopies,
				columns = numColumns,
				rows = numRows;

			m_GlassFrame = true;
			numCopies = 1;
			numRows = 1;
			numColumns = 1;

			var dg1 = CreatePage(pageNumber);
			dg.Children.Add(dg1);

			m_GlassFrame = plainPage;
			numCopies = copies;
			numColumns = columns;
			numRows = rows;

			return dg;
		}

		/// <summary>
		/// A translation is attached only for a nonzero offset; a page at the origin keeps no
		/// transform.
		/// </summary>
		private void AddPage(int pageNumber, double x, double y, ref DrawingGroup group)
		{
			var drawing = CreatePage(pageNumber);
			if (x != 0 || y != 0)
				drawing.Transform = new TranslateTransform(x, y);
			group.Children.Add(drawing);
		}

		/// <summary>
		/// A 50 by 60 box at (x, y) holding a filled rectangle, a circle and two polygons, clipped
		/// to the box; every colour passes through GetBrush, so grayscale mode applies.
		/// </summary>
		private DrawingGroup CreatePictureIcon(int x, int y)
		{
			return new DrawingGroup
			{
				ClipGeometry = Geometry.Parse("M0,0 V60 H50 V0 H0 Z"),
				Transform = new TranslateTransform(x, y),
				Children =
				{
					new GeometryDrawing
					{
						Geometry = new RectangleGeometry(new Rect(0, 0, 50, 60)),
						Brush = GetBrush(0xFFB5E4FF)
					},
					new GeometryDrawing
					{
						Geometry = new EllipseGeometry(new System.Windows.Point(35, 13), 6, 6),
						Brush = GetBrush(0xFFFFD700)
					},
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("F0 M50,60z M0,0z M50,60L50,48 37,35 12,60 50,60z"),
						Brush = GetBrush(0xFF65C7FF)
					},
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("F0 M50,60z M0,0z M0,60L0,44 17,27 50,60 0,60z"),
						Brush = GetBrush(0xFF87D3FF)
					}
				}
			};
		}

		/// <summary>
		/// Three sector paths inside a 60 by 60 clipped box, coloured through GetBrush.
		/// </summary>
		private DrawingGroup CreatePieIcon(int x, int y)
		{
			return new DrawingGroup
			{
				ClipGeometry = Geometry.Parse("M0,0 V60 H60 V0 H0 Z"),
				Transform = new TranslateTransform(x, y),
				Children =
				{
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("M 27.872 30.05 L 37.6874 0.998 C 35.2334 0.349334 32.658 0 30 0 C 13.4313 0 0 13.4313 0 30 C 0 46.5687 13.4313 60 30 60 C 33.1513 60 36.1887 59.5114 39.042 58.61 Z"),
						Brush = GetBrush(0xFF87D3FF)
					},
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("M 57.956 19.104 C 54.988 11.4973 49.006 5.39867 41.476 2.278 L 33.06 27.192 Z"),
						Brush = GetBrush(0xFF43A5DD)
					},
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("M 32.736 31.5033 L 42.7667 57.15 C 52.9494 52.3534 60 42.002 60 30 C 60 27.5607 59.7054 25.1907 59.1554 22.92 Z"),
						Brush = GetBrush(0xFF65B0FF)
					}
				}
			};
		}

		/// <summary>
		/// Four bars standing on the 60-unit baseline inside a 63 by 60 clipped box.
		/// </summary>
		private DrawingGroup CreateBarIcon(int x, int y)
		{
			return new DrawingGroup
			{
				ClipGeometry = Geometry.Parse("M0,0 V60 H63 V0 H0 Z"),
				Transform = new TranslateTransform(x, y),
				Children =
				{
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("M46,26v34H32V26H46z"),
						Brush = GetBrush(0xFF87D3FF)
					},
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("M63,3v57H48V3H63z"),
						Brush = GetBrush(0xFFB5E4FF)
					},
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("M30,18v42H16V18H30z"),
						Brush = GetBrush(0xFF65C7FF)
					},
					new GeometryDrawing
					{
						Geometry = Geometry.Parse("M14,41v19H0V41H14z"),
						Brush = GetBrush(0xFF87D3FF)
					}
				}
			};
		}

		/// <summary>
		/// In grayscale mode the colour becomes an opaque gray at the truncated mean of its red,
		/// green and blue bytes, and alpha is dropped; 0xFFB5E4FF gives (181 + 228 + 255) / 3 =
		/// 221.
		/// </summary>
		private SolidColorBrush GetBrush(uint color)
		{
			if (m_Fluent)
			{
				var g = (byte) ((Rgb.GetBlue8(color) + Rgb.GetGreen8(color) + Rgb.GetRed8(color)) / 3);
				return new SolidColorBrush(System.Windows.Media.Color.FromRgb(g, g, g));
			}

			return Func.ToSolidColorBrush(color);
		}

		/// <summary>
		/// The invariant culture keeps '.' as the decimal separator whatever the user's locale,
		/// which keeps the path markup built in CreatePage parseable; 74.25 stays "74.25".
		/// </summary>
		internal static string DestroyTag(double v) => v.ToString(CultureInfo.InvariantCulture);
	}
}
