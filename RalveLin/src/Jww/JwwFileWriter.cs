/*
 * Serializes a JwwDocument into the JWW binary layout: an ASCII signature, a header whose field
 * set grows with its version, the top-level entity list, the block list, and, from version 700, an
 * image list. The file overload creates or truncates the target and delegates to the stream
 * overload, which does all the writing. Each entity passes through WriteEntityObject, which writes
 * an object start, the shared base fields, then a body chosen by the entity's runtime type, and
 * recurses into nested lists for block definitions. Nothing here tags fields, so a reordered or
 * skipped write shifts every later value in the output.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace RalveLin.Jww
{
    public static class JwwFileWriter
    {
        /// <summary>
        /// Written ahead of a block definition's creation time when the full value follows instead
        /// of a 32-bit one; its bit pattern is used exactly as declared.
        /// </summary>
        private const uint Time64Marker = 0x8000000A;

        public static void Write(string fileName, JwwDocument document)
        {
            if (fileName == null)
            {
                throw new ArgumentNullException(nameof(fileName));
            }
            if (document == null)
            {
                throw new ArgumentNullException(nameof(document));
            }

            // FileMode.Create truncates an existing file, and FileShare.None keeps other handles
            // from opening it while writing; the using block disposes the stream even if
            // serialization throws.
            using (var stream = new FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None))
            {
                Write(stream, document);
            }
        }

        public static void Write(Stream stream, JwwDocument document)
        {
            if (stream == null)
            {
                throw new ArgumentNullException(nameof(stream));
            }
            if (document == null)
            {
                throw new ArgumentNullException(nameof(document));
            }

            // A missing header falls back to JwwHeader.CreateDefault(), and a version of 0 is
            // treated as 700; when the document has its own header, the 700 is assigned into that
            // object, so the caller's header changes too.
            var header = document.Header ?? JwwHeader.CreateDefault();
            if (header.Version == 0)
            {
                header.Version = 700u;
            }

            using (var writer = new JwwBinaryWriter(stream, true))
            {
                // The eight-byte ASCII signature is the first thing in the output, ahead of the
                // header.
                writer.Write(Encoding.ASCII.GetBytes("JwwData."));
                WriteHeader(writer, header);
                // Top-level entities go first and block definitions second; each list starts with
                // its own count from WriteEntityList.
                WriteEntityList(writer, header.Version, document.Entities);
                WriteEntityList(writer, header.Version, document.Blocks);
                // The image section exists only from version 700, so a header defaulted to 700
                // always gets one, with a count of 0 when there are no images.
                if (header.Version >= 700u)
                {
                    WriteImages(writer, document.Images);
                }
            }
        }

        /// <summary>
        /// Writes every header field in a fixed order, with version checks adding or swapping
        /// sections, so one header object yields different byte lengths for different versions.
        /// Arrays are read up to fixed sizes (16 groups, 16 layers, 10 pens, 257 SXF entries), and
        /// any shorter array throws IndexOutOfRangeException partway through the output.
        /// </summary>
        private static void WriteHeader(JwwBinaryWriter writer, JwwHeader header)
        {
            writer.Write(header.Version);
            writer.WriteMfcString(header.Memo);
            writer.Write(header.PaperSize);
            writer.Write(header.CurrentLayerGroup);

            // Each group writes its state, current layer, scale and protection, then its 16 layer
            // state and protection pairs, interleaved rather than array by array.
            for (var group = 0; group < 16; group++)
            {
                writer.Write(header.GroupStates[group]);
                writer.Write(header.CurrentLayers[group]);
                writer.Write(header.GroupScales[group]);
                writer.Write(header.GroupProtection[group]);
                for (var layer = 0; layer < 16; layer++)
                {
                    writer.Write(header.LayerStates[group, layer]);
                    writer.Write(header.LayerProtection[group, layer]);
                }
            }

            // Fourteen 32-bit zero words come before the five dimension settings, and another zero
            // word follows them.
            WriteZeros(writer, 14);
            for (var index = 0; index < 5; index++)
            {
                writer.Write(header.DimensionSettings[index]);
            }

            writer.Write(0U);
            writer.Write(header.MaxLineWidth);
            writer.Write(header.PrintOriginX);
            writer.Write(header.PrintOriginY);
            writer.Write(header.PrintScale);
            writer.Write(header.PrintSettings);
            writer.Write(header.GridMode);
            writer.Write(header.GridDisplayMinimum);
            writer.Write(header.GridX);
            writer.Write(header.GridY);
            writer.Write(header.GridBaseX);
            writer.Write(header.GridBaseY);

            // Layer names are written group by group: all 16 names of group 0 come before any name
            // of group 1.
            for (var group = 0; group < 16; group++)
            {
                for (var layer = 0; layer < 16; layer++)
                {
                    writer.WriteMfcString(header.LayerNames[group, layer]);
                }
            }
            for (var group = 0; group < 16; group++)
            {
                writer.WriteMfcString(header.GroupNames[group]);
            }

            writer.Write(header.ShadowLevel);
            writer.Write(header.ShadowMove);
            writer.Write(header.ShadowFlag);
            writer.Write(header.WallShadowLevel);
            // The sky level and arc radius exist only from version 300.
            if (header.Version >= 300u)
            {
                writer.Write(header.SkyLevel);
                writer.Write(header.SkyArcRadius);
            }

            writer.Write(header.Unit3D);
            writer.Write(header.ViewScale);
            writer.Write(header.ViewOriginX);
            writer.Write(header.ViewOriginY);
            writer.Write(header.RangeScale);
            writer.Write(header.RangeOriginX);
            writer.Write(header.RangeOriginY);

            // From version 300 there are eight mark-jump slots, each with a layer group, followed
            // by zero padding of three doubles, a 32-bit word and two doubles; below 300 there are
            // only four slots and no layer group.
            if (header.Version >= 300u)
            {
                for (var mark = 0; mark < 8; mark++)
                {
                    writer.Write(header.MarkJumpScale[mark]);
                    writer.Write(header.MarkJumpOriginX[mark]);
                    writer.Write(header.MarkJumpOriginY[mark]);
                    writer.Write(header.MarkJumpLayerGroup[mark]);
                }
                WriteDoubleZeros(writer, 3);
                writer.Write(0U);
                WriteDoubleZeros(writer, 2);
                writer.Write(header.TextBackgroundMargin);
                writer.Write(header.TextBackgroundFlags);
            }
            else
            {
                for (var mark = 0; mark < 4; mark++)
                {
                    writer.Write(header.MarkJumpScale[mark]);
                    writer.Write(header.MarkJumpOriginX[mark]);
                    writer.Write(header.MarkJumpOriginY[mark]);
                }
            }

            for (var index = 0; index < 10; index++)
            {
                writer.Write(header.DoubleLineOffsets[index]);
            }
            writer.Write(header.DoubleLineStopLength);

            for (var pen = 0; pen < 10; pen++)
            {
                writer.Write(header.ScreenColors[pen]);
                writer.Write(header.ScreenWidths[pen]);
            }
            for (var pen = 0; pen < 10; pen++)
            {
                writer.Write(header.PrintColors[pen]);
                writer.Write(header.PrintWidths[pen]);
                writer.Write(header.PrintPointRadii[pen]);
            }
            // Each matrix is written row by row and only the stated rows times columns are read,
            // for example 8 × 4 = 32 values for the regular line types.
            WriteUIntMatrix(writer, header.RegularLineTypes, 8, 4);
            WriteUIntMatrix(writer, header.RandomLineTypes, 5, 5);
            WriteUIntMatrix(writer, header.DoubleLineTypes, 4, 4);
            writer.Write(header.DrawScreenPoints);
            writer.Write(header.DrawPrintPoints);
            writer.Write(header.BitmapFirst);
            for (var flag = 0; flag < 8; flag++)
            {
                writer.Write(header.DrawingFlags[flag]);
            }

            // The version-gated sections that follow add up: 223 adds the eye settings, 225 the
            // last dimensions, 230 the custom solid color and 420 the SXF tables, so version 225
            // writes the first two but not the others.
            if (header.Version >= 223u)
            {
                writer.Write(header.DrawTime);
                writer.Write(header.EyeInitialized);
                for (var index = 0; index < 3; index++)
                {
                    writer.Write(header.EyeHorizontalRaw[index]);
                }
                for (var index = 0; index < 5; index++)
                {
                    writer.Write(header.EyeValues[index]);
                }
            }
            if (header.Version >= 225u)
            {
                for (var index = 0; index < 4; index++)
                {
                    writer.Write(header.LastDimensions[index]);
                }
            }
            if (header.Version >= 230u)
            {
                writer.Write(header.SolidCustomColorFlag);
                writer.Write(header.SolidCustomColor);
            }
            if (header.Version >= 420u)
            {
                // The 257 SXF entries take two passes: screen colors and widths first, then names
                // with their print color, width and point radius.
                for (var index = 0; index < 257; index++)
                {
                    writer.Write(header.SxfScreenColors[index]);
                    writer.Write(header.SxfScreenWidths[index]);
                }
                for (var index = 0; index < 257; index++)
                {
                    writer.WriteMfcString(header.SxfColorNames[index]);
                    writer.Write(header.SxfPrintColors[index]);
                    writer.Write(header.SxfPrintWidths[index]);
                    writer.Write(header.SxfPrintPointRadii[index]);
                }
                WriteUIntMatrix(writer, header.SxfLineTypes, 33, 4);
                // Each of the 33 SXF line types writes its name, its segment count, then exactly
                // 10 pitches, whatever that count is.
                for (var index = 0; index < 33; index++)
                {
                    writer.WriteMfcString(header.SxfLineTypeNames[index]);
                    writer.Write(header.SxfLineTypeSegmentCounts[index]);
                    for (var pitch = 0; pitch < 10; pitch++)
                    {
                        writer.Write(header.SxfLineTypePitches[index, pitch]);
                    }
                }
            }

            // The text settings follow the version-gated sections and are written for every
            // version.
            for (var text = 0; text < 10; text++)
            {
                writer.Write(header.TextWidths[text]);
                writer.Write(header.TextHeights[text]);
                writer.Write(header.TextSpacings[text]);
                writer.Write(header.TextColors[text]);
            }
            writer.Write(header.CurrentTextWidth);
            writer.Write(header.CurrentTextHeight);
            writer.Write(header.CurrentTextSpacing);
            writer.Write(header.CurrentTextColor);
            writer.Write(header.CurrentTextType);
            writer.Write(header.TextArrangeLineGap);
            writer.Write(header.TextArrangeCharacterCount);
            writer.Write(header.TextBaseOffsetFlags);
            for (var index = 0; index < 3; index++)
            {
                writer.Write(header.TextBaseOffsetX[index]);
            }
            for (var index = 0; index < 3; index++)
            {
                writer.Write(header.TextBaseOffsetY[index]);
            }
        }

        /// <summary>
        /// The count is always written: a null collection writes 0 and no entries. The count is
        /// widened to ulong before WriteCount gets it.
        /// </summary>
        private static void WriteEntityList<T>(JwwBinaryWriter writer, uint version, ICollection<T> entities)
            where T : JwwEntity
        {
            writer.WriteCount((ulong)(entities == null ? 0 : entities.Count));
            if (entities == null)
            {
                return;
            }

            foreach (T entity in entities)
            {
                WriteEntityObject(writer, version, (JwwEntity)entity);
            }
        }

        private static void WriteEntityObject(JwwBinaryWriter writer, uint version, JwwEntity entity)
        {
            // In the checked context, a version above 65535 throws OverflowException instead of
            // wrapping when it is narrowed to ushort.
            checked
            {
                // When WriteObjectStart returns false, nothing more is written for this entity: no
                // base fields and no body.
                if (!writer.WriteObjectStart(entity, entity?.MfcClassName, (ushort)version))
                {
                    return;
                }
            }
            // Every entity writes its base fields before its body; the switch below only adds
            // fields specific to the type.
            WriteBase(writer, version, entity);

            switch (entity)
            {
                case JwwLine line:
                    WriteLineBody(writer, line);
                    break;
                case JwwArc arc:
                    writer.Write(arc.CenterX);
                    writer.Write(arc.CenterY);
                    writer.Write(arc.Radius);
                    writer.Write(arc.StartAngle);
                    writer.Write(arc.SweepAngle);
                    writer.Write(arc.TiltAngle);
                    writer.Write(arc.Flatness);
                    writer.Write(arc.FullCircle);
                    break;
                case JwwPoint point:
                    WritePointBody(writer, point);
                    break;
                case JwwText text:
                    WriteTextBody(writer, text);
                    break;
                case JwwSolid solid:
                    // Corners are written in the order 1, 4, 2, 3; JwwSolidGeometry reads and
                    // assigns them in that same order.
                    writer.Write(solid.Point1X);
                    writer.Write(solid.Point1Y);
                    writer.Write(solid.Point4X);
                    writer.Write(solid.Point4Y);
                    writer.Write(solid.Point2X);
                    writer.Write(solid.Point2Y);
                    writer.Write(solid.Point3X);
                    writer.Write(solid.Point3Y);
                    // The explicit color is written only when the pen color is 10; any other pen
                    // color writes no color field.
                    if (solid.PenColor == 10)
                    {
                        writer.Write(solid.Color);
                    }
                    break;
                case JwwBlockInsert block:
                    writer.Write(block.X);
                    writer.Write(block.Y);
                    writer.Write(block.ScaleX);
                    writer.Write(block.ScaleY);
                    writer.Write(block.Rotation);
                    writer.Write(block.BlockNumber);
                    break;
                // The dimension line and text are always written inline. From version 420 the SXF
                // mode, two extension lines and four points follow. Missing parts are written as
                // default instances by the embedded helpers, so the layout stays fixed.
                case JwwDimension dimension:
                    WriteEmbeddedLine(writer, version, dimension.DimensionLine);
                    WriteEmbeddedText(writer, version, dimension.DimensionText);
                    if (version >= 420u)
                    {
                        writer.Write(dimension.SxfMode);
                        WriteEmbeddedLine(writer, version, dimension.ExtensionLine1);
                        WriteEmbeddedLine(writer, version, dimension.ExtensionLine2);
                        WriteEmbeddedPoint(writer, version, dimension.DimensionPoint1);
                        WriteEmbeddedPoint(writer, version, dimension.DimensionPoint2);
                        WriteEmbeddedPoint(writer, version, dimension.ExtensionPoint1);
                        WriteEmbeddedPoint(writer, version, dimension.ExtensionPoint2);
                    }
                    break;
                case JwwBlockDefinition block:
                    writer.Write(block.Number);
                    // The referenced flag is written as an int, 1 or 0.
                    writer.Write(block.Referenced ? 1 : 0);
                    // With the marker, the full creation time follows it. Without it, the value is
                    // narrowed to 32 bits in an unchecked context, so an out-of-range value is
                    // truncated instead of throwing.
                    if (block.UsesTime64Marker)
                    {
                        writer.Write(Time64Marker);
                        writer.Write(block.CreatedTime);
                    }
                    else
                    {
                        writer.Write(unchecked((uint)(int)block.CreatedTime));
                    }
                    writer.WriteMfcString(block.Name);
                    // Nested entities go through the same list writer with the same version, so a
                    // block definition's contents are prefixed by their own count.
                    WriteEntityList(writer, version, block.Entities);
                    break;
                default:
                    throw new NotSupportedException(
                        "Unsupported JWW entity type '" + entity.GetType().FullName + "'.");
            }
        }

        /// <summary>
        /// The base fields shared by all entities, in fixed order; the pen width exists only from
        /// version 351.
        /// </summary>
        private static void WriteBase(JwwBinaryWriter writer, uint version, JwwEntity entity)
        {
            writer.Write(entity.CurveGroup);
            writer.Write(entity.PenStyle);
            writer.Write(entity.PenColor);
            if (version >= 351u)
            {
                writer.Write(entity.PenWidth);
            }
            writer.Write(entity.Layer);
            writer.Write(entity.LayerGroup);
            writer.Write(entity.Flags);
        }

        private static void WriteLineBody(JwwBinaryWriter writer, JwwLine line)
        {
            writer.Write(line.StartX);
            writer.Write(line.StartY);
            writer.Write(line.EndX);
            writer.Write(line.EndY);
        }

        private static void WritePointBody(JwwBinaryWriter writer, JwwPoint point)
        {
            writer.Write(point.X);
            writer.Write(point.Y);
            writer.Write(point.Temporary);
            // A pen style of 100 adds the code, rotation and scale after the coordinates and
            // temporary flag.
            if (point.PenStyle == 100)
            {
                writer.Write(point.Code);
                writer.Write(point.Rotation);
                writer.Write(point.Scale);
            }
        }

        /// <summary>
        /// The numeric layout fields come first, then the font name and the text itself as MFC
        /// strings.
        /// </summary>
        private static void WriteTextBody(JwwBinaryWriter writer, JwwText text)
        {
            writer.Write(text.StartX);
            writer.Write(text.StartY);
            writer.Write(text.EndX);
            writer.Write(text.EndY);
            writer.Write(text.TextType);
            writer.Write(text.SizeX);
            writer.Write(text.SizeY);
            writer.Write(text.Spacing);
            writer.Write(text.AngleDegrees);
            writer.WriteMfcString(text.FontName);
            writer.WriteMfcString(text.Text);
        }

        /// <summary>
        /// Embedded parts get no object start of their own; a null part is replaced by a
        /// default-constructed instance, so the full base and body fields are still written.
        /// </summary>
        private static void WriteEmbeddedLine(JwwBinaryWriter writer, uint version, JwwLine line)
        {
            WriteBase(writer, version, line ?? new JwwLine());
            WriteLineBody(writer, line ?? new JwwLine());
        }

        private static void WriteEmbeddedPoint(JwwBinaryWriter writer, uint version, JwwPoint point)
        {
            WriteBase(writer, version, point ?? new JwwPoint());
            WritePointBody(writer, point ?? new JwwPoint());
        }

        private static void WriteEmbeddedText(JwwBinaryWriter writer, uint version, JwwText text)
        {
            WriteBase(writer, version, text ?? new JwwText());
            WriteTextBody(writer, text ?? new JwwText());
        }

        /// <summary>
        /// Unlike the entity lists, the image count is written as a plain int rather than through
        /// WriteCount; a null collection writes 0 and stops.
        /// </summary>
        private static void WriteImages(JwwBinaryWriter writer, ICollection<JwwImage> images)
        {
            writer.Write(images == null ? 0 : images.Count);
            if (images == null)
            {
                return;
            }

            foreach (JwwImage image in images)
            {
                // A null image or null data still produces an entry: the name as passed (null for
                // a null image), a length of 0 and no bytes.
                var data = image?.Data ?? Array.Empty<byte>();
                writer.WriteMfcString(image?.Name);
                writer.Write(data.Length);
                writer.Write(data);
            }
        }

        private static void WriteZeros(JwwBinaryWriter writer, int count)
        {
            for (var index = 0; index < count; index++)
            {
                writer.Write(0U);
            }
        }

        private static void WriteDoubleZeros(JwwBinaryWriter writer, int count)
        {
            for (var index = 0; index < count; index++)
            {
                writer.Write(0.0);
            }
        }

        /// <summary>
        /// Row-major order: all columns of row 0 come before row 1. Only the first rows × columns
        /// cells are read, even if the array is larger.
        /// </summary>
        private static void WriteUIntMatrix(JwwBinaryWriter writer, uint[,] values, int rows, int columns)
        {
            for (var row = 0; row < rows; row++)
            {
                for (var column = 0; column < columns; column++)
                {
                    writer.Write(values[row, column]);
                }
            }
        }
    }
}
