/*
 * Lays input images out as a grid of cells on one canvas and writes the canvas out one page at a
 * time, appending each page to the output file. Build reads the Collage section of the ini and
 * derives the grid, cell and canvas sizes into fields. It then creates the canvas through the
 * inherited Create and hands each input file to AddCell. AddCell pastes every page of a file into
 * the next free cell and advances a shared index. AddPage saves and clears the canvas once the
 * grid is full or a flush is asked for, and SaveTiffPage does the write.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Utils;
using System.Drawing;
using System.Drawing.Imaging;
using System.Xml.Serialization;
using System.Runtime.InteropServices;
using System.IO;

namespace GPInterfaceNET
{
    public class CollageMaker : GPImageWrapper
    {
        /// <summary>
        /// OneMultipageImage_to_onePageCollageImage flushes a page after every input file, so files
        /// never share a page. ListImages_to_multipageCollageImage packs cells across files and
        /// starts a new page only when the grid fills.
        /// </summary>
        public enum BuildMode
        {
            OneMultipageImage_to_onePageCollageImage,
            ListImages_to_multipageCollageImage,
        }

        /// <summary>
        /// Canvas, cell and grid sizes in pixels, set by Build and read by AddCell to place tiles.
        /// minWidth and minHeight are the grid's own footprint, padding and gaps included.
        /// </summary>
        int collageWidth;
        int collageHeight;
        int cellWidth;
        int cellHeight;
        int columns;
        int rows;
        int gapX;
        int gapY;
        int minWidth;
        int minHeight;

        ulong backColor;
        PixelType pixelType;

        /// <summary>
        /// Four pixel margins: entries 0 and 2 shrink the width, 1 and 3 the height, and AddCell
        /// offsets x by entry 0 and y by entry 1.
        /// </summary>
        List<int> padding;

        /// <summary>
        /// When this is empty, SaveTiffPage reports rc_NoErr_NothingToDo, and AddPage passes that
        /// code upward.
        /// </summary>
        string outFile;

        public ERetcode Build(IniFile ini)
        {
            var inputFilelist = ini.GetStringEntriesList("Collage", "F_");
            if (inputFilelist.IsNullOrEmpty())
            {
                return ERetcode.rc_InvalidParameter;
            }

            // This first pass opens every file only to count its pages, so the grid can be sized
            // for the total; files that fail to load add nothing here.
            int totalInputPages = 0;
            foreach (var inpfile in inputFilelist)
            {
                using (var gpimg = new GPImageWrapper())
                {
                    if (gpimg.Create() == 0)
                    {
                        if (gpimg.LoadFromFile(inpfile) == 0)
                        totalInputPages += (int)gpimg.Info.pages;
                    }
                }
            }
            if (totalInputPages == 0)
            {
                return ERetcode.rc_FileListIsEmpty;
            }

            // ------------------ parameters -------------------
            // build mode
            var buildMode = (BuildMode)ini.GetInt("Collage", "BuildMode", (int)BuildMode.ListImages_to_multipageCollageImage);

            // measurement
            var m = new Measurement()
            {
                DPI = ini.GetInt("Collage", "DPI", 96),
                ValueUnit = ini.GetEnum<Measurement.Unit>("Collage", "Unit", Measurement.Unit.Inch)
            };

            // inter-cell gaps
            gapX = m.ToPixelInt(ini.GetInt("Collage", "GapX", 0));
            gapY = m.ToPixelInt(ini.GetInt("Collage", "GapY", 0));
            
            // padding
            padding = ini.GetIntList("Collage", "Padding");
            // Fewer than four values fall back to zero margins. With four or more, every entry is
            // converted, though only the first four are read later.
            if (padding == null || padding.Count < 4)
            {
                padding = new List<int>() { 0, 0, 0, 0 };
            }
            else
            {
                for (int i = 0; i < padding.Count; i++)
                {
                    padding[i] = m.ToPixelInt(padding[i]);
                }
            }

            // collage size
            collageWidth = ini.GetInt("Collage", "CollageWidth", -1);
            collageHeight = ini.GetInt("Collage", "CollageHeight", -1);
            // A named paper format other than Custom overrides CollageWidth and CollageHeight,
            // taking the paper's inch sizes to pixels at the same DPI.
            var paperFormat = Paper.GetPaperByName(ini.GetString("Collage", "PaperFormat"));
            if (paperFormat != null && paperFormat.format != Paper.Format.Custom)
            {
                var mm = new Measurement { DPI = m.DPI, ValueUnit = Measurement.Unit.Inch };
                collageWidth = mm.ToPixelInt(paperFormat.inchX);
                collageHeight = mm.ToPixelInt(paperFormat.inchY);
            }
            if (collageWidth < 0 || collageHeight < 0)
            {
                return ERetcode.rc_InvalidParameter;
            }
            // Orientation 2 swaps width and height; any other value keeps them as they are.
            if (2 == ini.GetInt("Collage", "Orientation", 1))
            {
                Func.Swap(ref collageWidth, ref collageHeight);
            }

            // columns and rows
            columns = ini.GetInt("Collage", "Columns", -1);
            rows = ini.GetInt("Collage", "Rows", -1);
            // If either count is missing, the grid is made near square. For 7 pages, columns =
            // (int)(2.65 + 0.5) = 3 and rows = 7 / 3 + 1 = 3.
            if (columns < 0 || rows < 0)
            {
                columns = (int)(Math.Sqrt(totalInputPages) + 0.5);
                if (columns == 0)
                {
                    return ERetcode.rc_InvalidParameter;
                }
                rows = totalInputPages / columns + (totalInputPages % columns == 0 ? 0 : 1);
            }

            // cell size
            cellWidth = ini.GetInt("Collage", "CellWidth", -1);
            cellHeight = ini.GetInt("Collage", "CellHeight", -1);
            // Derived cells split the inner area evenly, then each loses one gap. Width 800,
            // padding 10 and 10, 3 columns and gapX 5 give 780 / 3 - 5 = 255.
            if (cellWidth < 0 || cellHeight < 0)
            {
                cellWidth = (collageWidth - padding[0] - padding[2]) / columns - gapX;
                if (cellWidth < 1)
                {
                    return ERetcode.rc_InvalidParameter;
                }
                cellHeight = (collageHeight - padding[1] - padding[3]) / rows - gapY;
                if (cellHeight < 1)
                {
                    return ERetcode.rc_InvalidParameter;
                }
            }

            // The grid's real footprint; with the example above it is 10 + 765 + 10 + 10 = 795. A
            // smaller canvas, as with large explicit cell sizes, is enlarged to fit. A larger one
            // leaves slack that AddCell splits evenly on both sides.
            minWidth = padding[0] + cellWidth * columns + gapX * (columns - 1) + padding[2];
            minHeight = padding[1] + cellHeight * rows + gapY * (rows - 1) + padding[3];
            if (collageWidth < minWidth)
            {
                collageWidth = minWidth;
            }
            if (collageHeight < minHeight)
            {
                collageHeight = minHeight;
            }

            PixelFormat pixelFormat = (PixelFormat)ini.GetInt("Collage", "PixelFormat", (int)PixelFormat.Format24bppRgb);
            pixelType = GPInterface.PixelFormat2PixelType(pixelFormat);
            // pixelType is kept for SaveTiffPage and for the tile buffers in AddCell. backColor
            // also refills the canvas after each saved page.
            backColor = ini.GetULong("Collage", "BackgroundColor", ulong.MaxValue);

            // ---------------- create collage object -------------------
            var retc = Create(collageWidth, collageHeight, pixelFormat, backColor);
            if (retc != 0)
            {
                return retc;
            }
            outFile = ini.GetString("Collage", "OutFile");

            int index = 0;
            int goodProcessedCells = 0;
            // index counts cells on the current page and carries over between files.
            // rc_NoErr_NothingToDo stops the loop, and other failures skip the file.
            foreach (var inpfile in inputFilelist)
            {
                retc = AddCell(inpfile, ref index);

                if (retc == 0)
                {
                    goodProcessedCells++;
                }
                else
                {
                    if (retc == ERetcode.rc_NoErr_NothingToDo)
                    {
                        break;
                    }
                }
                // In this mode AddPage is called with flush after every file, even one that
                // failed, so a partly filled page is written before the next file starts.
                if (buildMode == BuildMode.OneMultipageImage_to_onePageCollageImage)
                {
                    retc = AddPage(ref index, true);
                    if (retc != 0)
                    {
                        return retc;
                    }
                }
            }

            // Writes the last, partly filled page; it does nothing when index is already 0.
            retc = AddPage(ref index, true);
            if (retc != 0)
            {
                return retc;
            }

            // Success needs at least one file placed without error, yet pages holding cells from
            // files that failed partway may already have been written.
            if (goodProcessedCells <= 0)
            {
                return ERetcode.rc_FileConvertingFailed;
            }

            return ERetcode.rc_Ok;
        }

        /// <summary>
        /// Writes the canvas as one page through SaveToFile, passing settings in a fresh IniFile.
        /// Append is set whenever outFile already exists, so a file present before Build is
        /// extended rather than replaced.
        /// </summary>
        public ERetcode SaveTiffPage()
        {
            if (outFile.IsNullOrEmpty())
            {
                return ERetcode.rc_NoErr_NothingToDo;
            }
            IniFile ini = new IniFile();

            ini.SetString("Image", "OutFilepath", outFile);
            ini.SetInt("Image", "PictureFormat", 901);
            ini.SetInt("Image", "PixelType", (int)pixelType);
            ini.SetBool("Image", "Append", LongFile.Exists(outFile));
            return this.SaveToFile(ini);
        }
        
        private ERetcode AddPage(ref int index, bool flush)
        {
            // Saves only when the grid is full, or when flush is set and at least one cell is on
            // the page, so an empty canvas is never written. After a save the canvas is refilled
            // with backColor and index restarts at 0. A failed save leaves index unchanged.
            if (index >= columns * rows || (index > 0 && flush))
            {
                var retc = SaveTiffPage();
                if (retc != 0)
                {
                    return retc;
                }

                retc = FillColor(this.backColor);
                if (retc != 0)
                {
                    return retc;
                }
                index = 0;
            }
            return ERetcode.rc_Ok;
        }
        
        private ERetcode AddCell(string filepath, ref int index)
        {
            // Saves a page left full by an earlier cell whose save did not complete, before
            // anything is drawn over it.
            ERetcode retc = AddPage(ref index, false);
            if (retc != 0)
            {
                return retc;
            }
            
            retc = ERetcode.rc_UndefinedError;

            // gch pins one page's buffer at a time. It is freed before the next page's buffer is
            // pinned, and again in finally, so every exit releases it.
            GCHandle? gch = null;
            GPImageWrapper gpimgWrap = null;
            try
            {
                gpimgWrap = new GPImageWrapper();
                retc = gpimgWrap.Create();
                if (retc != 0)
                {
                    return retc;
                }
                retc = gpimgWrap.LoadFromFile(filepath);
                if (retc != 0)
                {
                    return retc;
                }
                for (int i = 0; i < (int)gpimgWrap.Info.pages; i++)
                {
                    if (i > 0)
                    {
                        retc = gpimgWrap.SeekToPage(i);
                        if (retc != 0)
                        {
                            return retc;
                        }
                    }
                    // Pages larger than the cell in either direction are scaled to the cell size.
                    // Smaller pages keep their own size and are centred in the cell.
                    if (gpimgWrap.Width > cellWidth || gpimgWrap.Height > cellHeight)
                    {
                        retc = gpimgWrap.Scale(cellWidth, cellHeight);
                        if (retc != 0)
                        {
                            return retc;
                        }
                    }

                    // The tile buffer uses the collage's pixelType and stride, so GetTile hands
                    // back the page in the canvas's type and the same buffer feeds SetRawTile.
                    var mpx = new GPInterface.Data_MemoryPixmap()
                    {
                        width = gpimgWrap.Width,
                        height = gpimgWrap.Height,
                        stride = (int)GPInterface.GetLineBytes(gpimgWrap.Width, pixelType, true),
                        pixelType = (uint)pixelType,
                    };

                    var drt = new GPInterface.Data_GetTile(mpx, 0, 0, gpimgWrap.Width, gpimgWrap.Height);
                    byte[] data = new byte[drt.mpx.stride * gpimgWrap.Height];
                    if (gch?.IsAllocated == true)
                    {
                        gch?.Free();
                    }
                    gch = GCHandle.Alloc(data, GCHandleType.Pinned);
                    drt.mpx.scan0 = gch.HasValue ? gch.GetValueOrDefault().AddrOfPinnedObject() : IntPtr.Zero;

                    object p;
                    retc = GPInterface.ProcessImage(gpimgWrap.Handle, GPInterface.TaskId.GetTile, drt, out p);
                    if (retc != 0)
                    {
                        return retc;
                    }

                    // The cell column is index % columns and the row is index / columns. For index
                    // 4 in the example grid (3 columns, cell 255, gap 5, padding 10, slack 5) and
                    // a 200-wide page, x0 = 10 + 255 + 5 + 27 + 2 = 299.
                    var srt = new GPInterface.Data_SetRawTile
                    {
                        mpx = new GPInterface.Data_MemoryPixmap 
	                    {
                            width = gpimgWrap.Width,
                            height = gpimgWrap.Height,
                            stride = (int)GPInterface.GetLineBytes(gpimgWrap.Width, pixelType, true),
                            pixelType = (uint)pixelType,
                            scan0 = drt.mpx.scan0
	                    },
                        x0 = padding[0] + cellWidth * (index % columns) + gapX * (index % columns) + (cellWidth - gpimgWrap.Width) / 2 + (collageWidth - minWidth) / 2,
                        y0 = padding[1] + cellHeight * (index / columns) + gapY * (index / columns) + (cellHeight - gpimgWrap.Height) / 2 + (collageHeight - minHeight) / 2
                    };

                    retc = GPInterface.ProcessImage(Handle, GPInterface.TaskId.SetRawTile, srt, out p);
                    if (retc != 0)
                    {
                        return retc;
                    }
                    // Moves to the next cell and saves as soon as the grid fills, so a multipage
                    // file can run over onto later pages.
                    index++;
                    retc = AddPage(ref index, false);
                    if (retc != 0)
                    {
                        return retc;
                    }
                }
                return ERetcode.rc_Ok;
            }
            catch
            {
            }
            finally
            {
                gpimgWrap?.Dispose();
                if (gch?.IsAllocated == true)
                {
                    gch?.Free();
                }
            }
            // Reached only after a caught exception; retc then holds the last code set before it.
            return retc;
        }
    }
}
