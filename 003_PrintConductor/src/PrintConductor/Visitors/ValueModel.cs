/*
 * Builds a WPF DrawingImage that shows one or more paper sheets. NewSingleton draws each sheet as
 * either a framed rectangle or a page with a folded corner. The sheet holds one of three things: a
 * single icon with ruled lines, a grid of miniature sheets, or a "columns x rows" label.
 * RegisterSingleton arranges sheets numbered 1 to 3 as one stack, two stacks, or three columns of
 * pairs, and RateSingleton adds each of them to one shared DrawingGroup. Miniature sheets come
 * from LoginSingleton, which briefly overwrites this instance's layout fields so that the nested
 * draw produces a plain single-icon sheet, then restores them. Icon colours pass through
 * PopSingleton, which turns them gray when the grayscale flag is set.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Windows.Media;
using Utils.Gfx;
using Utils;

namespace PrintConductor.Visitors
{
	internal class ValueModel
	{
		/// <summary>
		/// Layout flags and counts are set once by the constructor. LoginSingleton changes
		/// _DecoratorModel, _IteratorModel, _ServiceModel and _MerchantModel only for the length of
		/// one nested draw.
		/// </summary>
		private bool m_VisitorModel;
		private bool _RuleModel;
		private bool _DecoratorModel;
		private bool _IdentifierModel;
		private int _IteratorModel;
		private int _ServiceModel;
		private int _MerchantModel;

		/// <summary>
		/// Never changed in the shown code, so the substitution of an upright sheet at the grid
		/// step depends only on m_VisitorModel.
		/// </summary>
		private bool m_DefinitionModel = true;

		/// <summary>
		/// Sheet width and height in drawing units. All of the geometry below is derived from these
		/// two values.
		/// </summary>
		internal double m_AccountModel;
		internal double _IndexerModel;

		/// <summary>
		/// The fourth argument sets the group count and the fifth sets the stacking flag, which is
		/// the reverse of the field order. When isinfo is true the sheet is 297 wide by 210 high;
		/// otherwise it is 210 by 297.
		/// </summary>
		internal ValueModel(bool isinfo, bool ismap, bool isutil, int row_cust2, bool ispol3, int idxasset4, int indexOfvalue5)
		{
			m_VisitorModel = isinfo;
			_RuleModel = ismap;
			_DecoratorModel = isutil;
			_IdentifierModel = ispol3;
			_IteratorModel = row_cust2;
			_ServiceModel = idxasset4;
			_MerchantModel = indexOfvalue5;

			if (isinfo) {
				m_AccountModel = 297d;
				_IndexerModel = 210d;

			} else {
				m_AccountModel = 210d;
				_IndexerModel = 297d;
			}
		}

		/// <summary>
		/// Every sheet is added to one DrawingGroup, and later children draw over earlier ones.
		/// Sheet 1 is added last in each stack, so it ends up in front.
		/// </summary>
		internal System.Windows.Media.DrawingImage RegisterSingleton()
		{
			// A struct local only counts as assigned once every one of its fields is set, which is
			// why both fields are filled before a is passed by ref.
			MethodContainerDic a;
			a._BroadcasterBase = this;
			a.annotationBase = new DrawingGroup();

			// Offsets between stacked sheets. For a 210 by 297 sheet, stepX is about 36.21 and
			// stepY about 51.21, so a stack of three covers about 282.41 by 399.41.
			double stepX = m_AccountModel / 5.8;
			double stepY = _IndexerModel / 5.8;
			// Start of the second stack: the sheet width, plus the first stack's two horizontal
			// steps, plus a fifth of the width. For a 210-wide sheet that is 210 + 72.41 + 42 =
			// 324.41, which leaves 42 units between the two stacks.
			double secondOffset = m_AccountModel + stepX * 2d + m_AccountModel / 5d;

			if (_IteratorModel > 1)
			{
				if (_IdentifierModel)
				{
					RateSingleton(3, stepX * 2d, 0d, ref a);
					RateSingleton(2, stepX, stepY, ref a);
					RateSingleton(1, 0d, stepY * 2d, ref a);
					RateSingleton(3, secondOffset + stepX * 2d, 0d, ref a);
					RateSingleton(2, secondOffset + stepX, stepY, ref a);
					RateSingleton(1, secondOffset, stepY * 2d, ref a);
				}
				else
				{
					// Three columns, each holding two sheets with the same number. The back sheet
					// is shifted right and the front sheet is shifted down. Columns are width +
					// stepX + width/5 apart, which is 288.21 for a 210-wide sheet.
					double columnOffset = m_AccountModel + stepX + m_AccountModel / 5d;

					RateSingleton(1, stepX, 0d, ref a);
					RateSingleton(1, 0d, stepY, ref a);
					RateSingleton(2, columnOffset + stepX, 0d, ref a);
					RateSingleton(2, columnOffset, stepY, ref a);
					RateSingleton(3, columnOffset * 2d + stepX, 0d, ref a);
					RateSingleton(3, columnOffset * 2d, stepY, ref a);
				}
			}
			else
			{
				// Single stack, with sheet 3 at the back top right and sheet 1 at the front bottom
				// left.
				RateSingleton(3, stepX * 2d, 0d, ref a);
				RateSingleton(2, stepX, stepY, ref a);
				RateSingleton(1, 0d, stepY * 2d, ref a);
			}

			System.Windows.Media.DrawingImage drawingImage = new System.Windows.Media.DrawingImage(a.annotationBase);
			return drawingImage;
		}

		/// <summary>
		/// Draws one sheet at the origin. A positive iconKind also draws its number as a badge,
		/// while a negative one, used for miniature cells, gives the same icon with no badge. In
		/// the single-icon case the magnitude must be 1, 2 or 3; any other value, 0 included,
		/// throws ArgumentOutOfRangeException.
		/// </summary>
		private DrawingGroup NewSingleton(int iconKind)
		{
			// Corner of the fold. For a 210 by 297 sheet the cut runs from (140, 0) to (210,
			// 74.25).
			double foldX = m_AccountModel / 3.0 * 2.0;
			double foldY = _IndexerModel / 4.0;
			DrawingGroup drawingGroup = new DrawingGroup();

			PathFigure pathFigure;
			PathGeometry pathGeometry;
			PathFigure pathFigure2;
			PathGeometry pathGeometry2;
			DrawingGroup drawingGroup2;
			int i;
			GeometryDrawing geometryDrawing;

			// A set _DecoratorModel selects a plain framed rectangle. Otherwise the outline traces
			// the sheet with its top right corner cut off and then the folded triangle, so both
			// share one stroke.
			if (_DecoratorModel) {
				drawingGroup.Children.Add(new GeometryDrawing {
					Geometry = new RectangleGeometry(new System.Windows.Rect(0d, 0d, m_AccountModel, _IndexerModel)),
					Brush = System.Windows.Media.Brushes.White,
					Pen = new System.Windows.Media.Pen(System.Windows.Media.Brushes.Gray, 2d)
				});
			} else {
				pathFigure = new PathFigure {
					IsClosed = true,
					StartPoint = new System.Windows.Point(0d, 0d)
				};
				pathFigure.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(0d, _IndexerModel)
				});
				pathFigure.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(m_AccountModel, _IndexerModel)
				});
				pathFigure.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(m_AccountModel, foldY)
				});
				pathFigure.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(foldX, 0d),
					IsSmoothJoin = true
				});
				pathFigure.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(foldX, foldY)
				});
				pathFigure.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(m_AccountModel, foldY),
					IsSmoothJoin = true
				});
				pathFigure.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(foldX, 0d)
				});
				pathGeometry = new PathGeometry {
					FillRule = FillRule.Nonzero
				};
				pathGeometry.Figures.Add(pathFigure);

				drawingGroup.Children.Add(new GeometryDrawing {
					Geometry = pathGeometry,
					Brush = System.Windows.Media.Brushes.White,
					Pen = new System.Windows.Media.Pen(System.Windows.Media.Brushes.Gray, 2d)
				});

				// The fold triangle is used as a clip, so the five bars below only show inside it.
				pathFigure2 = new PathFigure {
					IsClosed = true,
					StartPoint = new System.Windows.Point(m_AccountModel, foldY)
				};
				pathFigure2.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(foldX, 0d)
				});
				pathFigure2.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(foldX, foldY)
				});
				pathFigure2.Segments.Add(new LineSegment {
					Point = new System.Windows.Point(m_AccountModel, foldY)
				});

				pathGeometry2 = new PathGeometry();
				pathGeometry2.Figures.Add(pathFigure2);

				drawingGroup2 = new DrawingGroup {
					ClipGeometry = pathGeometry2
				};

				// The bars start at width/1.36 and are 8 apart. For a 210-wide sheet they sit at x
				// = 154.41 through 186.41.
				for (i = 0; i < 5; i++) {
					geometryDrawing = new GeometryDrawing {
						Geometry = new RectangleGeometry(new System.Windows.Rect(m_AccountModel / 1.36d + i * 8, 1d, 3d, m_VisitorModel ? 44.11764705882353d : 60d)),
						Brush = System.Windows.Media.Brushes.LightGray
					};
					drawingGroup2.Children.Add(geometryDrawing);
				}
				drawingGroup.Children.Add(drawingGroup2);
			}
			if (_ServiceModel <= 1 && _MerchantModel <= 1) {
				DrawingCollection children = drawingGroup.Children;
				DrawingGroup item;
				// Icons have a fixed size and are placed at (20, 20) whatever the sheet size. The
				// tallest icon is 60 high, so it ends at y = 80, above the first ruled line at y =
				// 100.
				if (iconKind == -3 || iconKind == 3) {
					item = InstantiateSingleton(20, 20);
				} else if (iconKind == -2 || iconKind == 2) {
					item = StopSingleton(20, 20);
				} else if (iconKind == -1 || iconKind == 1) {
					item = CheckSingleton(20, 20);
				} else {
					throw new ArgumentOutOfRangeException(nameof(iconKind));
				}
				children.Add(item);

				int lineIndex = 0;
				// A 297-high sheet gets 22 lines, the last running from y = 268 to 271. A 210-high
				// sheet gets 11 lines, the last running from 180 to 183. Both stay inside the
				// sheet.
				while ((!m_VisitorModel) ? (lineIndex < 22) : (lineIndex < 11)) {
					GeometryDrawing geometryDrawing2 = new GeometryDrawing {
						Geometry = new RectangleGeometry(new System.Windows.Rect(20d, 100 + lineIndex * 8, m_AccountModel - 40d, 3d)),
						Brush = System.Windows.Media.Brushes.LightGray
					};
					drawingGroup.Children.Add(geometryDrawing2);
					lineIndex++;
				}
			} else if (_ServiceModel <= 3 && _MerchantModel <= 3) {
				// Grid of miniature sheets, used when there are at most 3 columns and 3 rows.
				DrawingGroup clipGroup;
				if (!_DecoratorModel) {
					clipGroup = new DrawingGroup();
					// The clip is the sheet minus a rectangle to the right of foldX - 1 and above
					// foldY + 2, which keeps the cells out of the folded corner.
					clipGroup.ClipGeometry = PathGeometry.Parse(string.Concat(new string[]
					{
						"M0,0 V",
						OrderSingleton(_IndexerModel),
						" H",
						OrderSingleton(m_AccountModel),
						" V",
						OrderSingleton(foldY + 2d),
						" H",
						OrderSingleton(foldX - 1d),
						" V0 Z"
					}));
				} else {
					// On a plain sheet the cells go straight into the sheet's own group, which is
					// why that group is not added a second time after the loop.
					clipGroup = drawingGroup;
				}
				DrawingGroup targetGroup = clipGroup;
				double marginX = m_AccountModel / 10.0;
				double marginY = _IndexerModel / 10.0;
				double areaWidth = m_AccountModel - marginX * 2.0;
				double areaHeight = _IndexerModel - marginY * 2.0;
				// Cells share the 80% of each dimension left after a one-tenth margin on each
				// side. The first gap estimate is a fifth of a cell; the cell shrinks by that
				// amount, then the gap is recomputed so cells plus gaps fill the area exactly. For
				// 210 wide and 2 columns: area 168, cell 84, first gap 16.8, cell 67.2, final gap
				// 33.6.
				double cellWidth = areaWidth / _ServiceModel;
				double cellHeight = areaHeight / _MerchantModel;
				double gapX = (_ServiceModel == 1) ? 0d : (cellWidth / 5d);
				double gapY = (_MerchantModel == 1) ? 0d : (cellHeight / 5d);
				cellWidth -= gapX;
				cellHeight -= gapY;
				gapX = ((_ServiceModel == 1) ? 0d : ((areaWidth - cellWidth * _ServiceModel) / (_ServiceModel - 1)));
				gapY = ((_MerchantModel == 1) ? 0d : ((areaHeight - cellHeight * _MerchantModel) / (_MerchantModel - 1)));
				double cellY = marginY;
				// On a wide sheet the cells are drawn by a new 210 by 297 model with the same
				// settings, so the miniatures stand upright. Otherwise this instance draws them.
				ValueModel cellModel = (!m_VisitorModel || !m_DefinitionModel) ? this : new ValueModel(false, _RuleModel, _DecoratorModel, _IteratorModel, _IdentifierModel, _ServiceModel, _MerchantModel);
				// Cells are numbered 1, 2, 3, 1, ... in row order and passed negated, so each gets
				// an icon but no badge.
				int pageKind = 1;
				for (int j = 0; j < _MerchantModel; j++) {
					double cellX = marginX;
					for (int k = 0; k < _ServiceModel; k++) {
						targetGroup.Children.Add(cellModel.LoginSingleton(cellX, cellY, cellWidth, cellHeight, -pageKind));
						cellX += cellWidth + gapX;
						pageKind++;
						if (pageKind == 4) {
							pageKind = 1;
						}
					}
					cellY += cellHeight + gapY;
				}
				if (!_DecoratorModel) {
					drawingGroup.Children.Add(targetGroup);
				}
			} else {
				// More than 3 columns or rows: the counts are drawn as centered text over a circle
				// whose radius is two thirds of the text width. The circle is added first so the
				// text lies on top of it.
				FormattedText formattedText = new FormattedText(string.Format("{0}x{1}", _ServiceModel, _MerchantModel), CultureInfo.CurrentCulture,
					System.Windows.FlowDirection.LeftToRight, new System.Windows.Media.Typeface("Segoe UI"), 48d, System.Windows.Media.Brushes.Black);

				geometryDrawing = new GeometryDrawing {
					Geometry = formattedText.BuildGeometry(new System.Windows.Point((m_AccountModel - formattedText.Width) / 2d, (_IndexerModel - formattedText.Height) / 2d)),
					Brush = _RuleModel ? System.Windows.Media.Brushes.White : Func.ToSolidColorBrush(4282664004u)
				};

				double radius = formattedText.Width / 3.0 * 2.0;
				GeometryDrawing geometryDrawing3 = new GeometryDrawing {
					Geometry = new EllipseGeometry(new System.Windows.Point(m_AccountModel / 2.0, _IndexerModel / 2.0), radius, radius),
					Brush = _RuleModel ? Func.ToSolidColorBrush(4286019447u) : Func.ToSolidColorBrush(4290110719u)
				};
				drawingGroup.Children.Add(geometryDrawing3);
				drawingGroup.Children.Add(geometryDrawing);
			}
			// The badge text starts at (width - 32, height - 53). A white circle with a radius of
			// half the text height is centered on the text and added first, so the digit stays
			// visible on top of it.
			if (iconKind > 0) {
				FormattedText formattedText2 = new FormattedText(string.Format("{0}", iconKind), CultureInfo.CurrentCulture,
					System.Windows.FlowDirection.LeftToRight, new System.Windows.Media.Typeface("Segoe UI"), 26d, System.Windows.Media.Brushes.Black);

				double badgeRadius = formattedText2.Height / 2.0;
				GeometryDrawing geometryDrawing4 = new GeometryDrawing {
					Geometry = new EllipseGeometry(new System.Windows.Point(m_AccountModel - 32.0 + formattedText2.Width / 2.0, _IndexerModel - 53.0 + formattedText2.Height / 2.0), badgeRadius, badgeRadius),
					Brush = System.Windows.Media.Brushes.White
				};
				drawingGroup.Children.Add(geometryDrawing4);

				GeometryDrawing geometryDrawing5 = new GeometryDrawing {
					Geometry = formattedText2.BuildGeometry(new System.Windows.Point(m_AccountModel - 32.0, _IndexerModel - 53.0)),
					Brush = Func.ToSolidColorBrush(4283782485u)
				};
				drawingGroup.Children.Add(geometryDrawing5);
			}
			return drawingGroup;
		}

		/// <summary>
		/// Draws one miniature sheet fitted inside the box at (reference, connection), of size
		/// consumer by reference2.
		/// </summary>
		private DrawingGroup LoginSingleton(double reference, double connection, double consumer, double reference2, int IDtoken3)
		{
			double boxWidth = consumer;
			double boxHeight = reference2;

			// The size is adjusted in place against the sheet size. The original box size is kept
			// so the result can be centered in the space left over.
			GfxExtensions.MakeProportionalSize(ref consumer, ref reference2, m_AccountModel, _IndexerModel);

			TransformGroup transformGroup = new TransformGroup();
			// Scaling is done from the origin before the translation, so the translation is in box
			// coordinates. The offset is half of the space left over in each direction.
			transformGroup.Children.Add(new ScaleTransform(consumer / m_AccountModel, reference2 / _IndexerModel, 0d, 0d));
			transformGroup.Children.Add(new TranslateTransform(reference + (boxWidth - consumer) / 2.0, connection + (boxHeight - reference2) / 2.0));

			DrawingGroup drawingGroup = new DrawingGroup {
				Transform = transformGroup
			};

			bool isUtil = _DecoratorModel;
			int pageMode = _IteratorModel;
			int serviceCount = _ServiceModel;
			int merchantCount = _MerchantModel;

			// Forces a framed sheet with one icon, so the nested NewSingleton takes the
			// single-page branch instead of drawing another grid.
			_DecoratorModel = true;
			_IteratorModel = 1;
			ValueModel self = this;
			_MerchantModel = 1;
			self._ServiceModel = 1;

			DrawingGroup drawingGroup2 = NewSingleton(IDtoken3);
			drawingGroup.Children.Add(drawingGroup2);

			// This may be the same instance whose NewSingleton loop is still running. That loop's
			// bounds and its _DecoratorModel check after the loop read these fields, so if they
			// stayed at 1 the grid would stop after one cell.
			_DecoratorModel = isUtil;
			_IteratorModel = pageMode;
			_ServiceModel = serviceCount;
			_MerchantModel = merchantCount;

			return drawingGroup;
		}

		/// <summary>
		/// Draws sheet number init_length and adds it to the shared group, translating it only when
		/// the offset is not (0, 0).
		/// </summary>
		private void RateSingleton(int init_length, double reg, double dic, ref MethodContainerDic reg2)
		{
			DrawingGroup drawingGroup = NewSingleton(init_length);

			if (reg != 0.0 || dic != 0.0) {
				drawingGroup.Transform = new TranslateTransform(reg, dic);
			}
			reg2.annotationBase.Children.Add(drawingGroup);
		}

		/// <summary>
		/// Icon for kind 1: a 50 by 60 rectangle with a circle and two triangles, clipped to its
		/// bounds and moved to (setup, attr_end).
		/// </summary>
		private DrawingGroup CheckSingleton(int setup, int attr_end)
		{
			DrawingGroup drawingGroup = new DrawingGroup {
				ClipGeometry = PathGeometry.Parse("M0,0 V60 H50 V0 H0 Z"),
				Transform = new TranslateTransform(setup, attr_end)
			};

			GeometryDrawing geometryDrawing = new GeometryDrawing {
				Geometry = new RectangleGeometry(new System.Windows.Rect(0d, 0d, 50d, 60d)),
				Brush = PopSingleton(4290110719u)
			};
			drawingGroup.Children.Add(geometryDrawing);

			GeometryDrawing geometryDrawing2 = new GeometryDrawing {
				Geometry = new EllipseGeometry(new System.Windows.Point(35.0, 13.0), 6.0, 6.0),
				Brush = PopSingleton(4294956800u)
			};
			drawingGroup.Children.Add(geometryDrawing2);

			GeometryDrawing geometryDrawing3 = new GeometryDrawing {
				Geometry = PathGeometry.Parse("F0 M50,60z M0,0z M50,60L50,48 37,35 12,60 50,60z"),
				Brush = PopSingleton(4284860415u)
			};
			drawingGroup.Children.Add(geometryDrawing3);

			GeometryDrawing geometryDrawing4 = new GeometryDrawing {
				Geometry = PathGeometry.Parse("F0 M50,60z M0,0z M0,60L0,44 17,27 50,60 0,60z"),
				Brush = PopSingleton(4287091711u)
			};
			drawingGroup.Children.Add(geometryDrawing4);

			return drawingGroup;
		}

		/// <summary>
		/// Icon for kind 2: three wedges of a 60 by 60 disc, clipped and moved in the same way.
		/// </summary>
		private DrawingGroup StopSingleton(int ID_item, int predsize)
		{
			DrawingGroup drawingGroup = new DrawingGroup {
				ClipGeometry = PathGeometry.Parse("M0,0 V60 H60 V0 H0 Z"),
				Transform = new TranslateTransform(ID_item, predsize)
			};

			GeometryDrawing geometryDrawing = new GeometryDrawing {
				Geometry = PathGeometry.Parse("M 27.872 30.05 L 37.6874 0.998 C 35.2334 0.349334 32.658 0 30 0 C 13.4313 0 0 13.4313 0 30 C 0 46.5687 13.4313 60 30 60 C 33.1513 60 36.1887 59.5114 39.042 58.61 Z"),
				Brush = PopSingleton(4287091711u)
			};
			drawingGroup.Children.Add(geometryDrawing);

			GeometryDrawing geometryDrawing2 = new GeometryDrawing {
				Geometry = PathGeometry.Parse("M 57.956 19.104 C 54.988 11.4973 49.006 5.39867 41.476 2.278 L 33.06 27.192 Z"),
				Brush = PopSingleton(4282623453u)
			};
			drawingGroup.Children.Add(geometryDrawing2);

			GeometryDrawing geometryDrawing3 = new GeometryDrawing {
				Geometry = PathGeometry.Parse("M 32.736 31.5033 L 42.7667 57.15 C 52.9494 52.3534 60 42.002 60 30 C 60 27.5607 59.7054 25.1907 59.1554 22.92 Z"),
				Brush = PopSingleton(4284854527u)
			};
			drawingGroup.Children.Add(geometryDrawing3);

			return drawingGroup;
		}

		/// <summary>
		/// Icon for kind 3: four vertical bars of different heights in a 63 by 60 box.
		/// </summary>
		private DrawingGroup InstantiateSingleton(int max_res, int pol_low)
		{
			DrawingGroup drawingGroup = new DrawingGroup {
				ClipGeometry = PathGeometry.Parse("M0,0 V60 H63 V0 H0 Z"),
				Transform = new TranslateTransform(max_res, pol_low)
			};

			GeometryDrawing geometryDrawing = new GeometryDrawing {
				Geometry = PathGeometry.Parse("M46,26v34H32V26H46z"),
				Brush = PopSingleton(4287091711u)
			};
			drawingGroup.Children.Add(geometryDrawing);

			GeometryDrawing geometryDrawing2 = new GeometryDrawing {
				Geometry = PathGeometry.Parse("M63,3v57H48V3H63z"),
				Brush = PopSingleton(4290110719u)
			};
			drawingGroup.Children.Add(geometryDrawing2);

			GeometryDrawing geometryDrawing3 = new GeometryDrawing {
				Geometry = PathGeometry.Parse("M30,18v42H16V18H30z"),
				Brush = PopSingleton(4284860415u)
			};
			drawingGroup.Children.Add(geometryDrawing3);

			GeometryDrawing geometryDrawing4 = new GeometryDrawing {
				Geometry = PathGeometry.Parse("M14,41v19H0V41H14z"),
				Brush = PopSingleton(4287091711u)
			};
			drawingGroup.Children.Add(geometryDrawing4);

			return drawingGroup;
		}

		/// <summary>
		/// In grayscale mode each colour becomes the integer mean of the red, green and blue parts
		/// returned by the Rgb helpers; for example, 30, 60 and 90 give a gray of 60. The sum is at
		/// most 765, so the result of dividing by 3 always fits in a byte.
		/// </summary>
		private System.Windows.Media.SolidColorBrush PopSingleton(uint config_High)
		{
			if (_RuleModel)
			{
				byte b = (byte)(((uint)(Rgb.GetBlue8(config_High) + Rgb.GetGreen8(config_High) + Rgb.GetRed8(config_High))) / 3u);
				return new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(b, b, b));
			}
			return Func.ToSolidColorBrush(config_High);
		}

		/// <summary>
		/// The invariant culture keeps '.' as the decimal separator. Path markup would read a comma
		/// as a break between numbers, so 74,25 would be taken as two values.
		/// </summary>
		internal static string OrderSingleton(double value)
		{
			return value.ToString(CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Carries the group that each RateSingleton call adds a sheet to.
		/// </summary>
		private struct MethodContainerDic
		{
			public ValueModel _BroadcasterBase;
			public DrawingGroup annotationBase;
		}
	}
}
