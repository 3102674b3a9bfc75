/*
 * Parses a JWW drawing from a file or stream into a JwwDocument. It checks an 8-byte ASCII
 * signature, then reads a fixed-layout header, the entity list, the block definition list and, for
 * version 700 or later, an embedded image list. Every value is read in sequence through one
 * JwwBinaryReader, so adding or dropping a single read shifts every later field. The version read
 * by ReadHeader is passed down to each entity read, because the base, dimension and header layouts
 * vary with it. Entities are created from a class-name token, registered with the reader, and then
 * filled by the shared ReadBase plus a type-specific body; block definitions recurse into
 * ReadEntityList for their nested entities.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace RalveLin.Jww;

/// <summary>
/// Reads JWW drawing files.
/// </summary>
public static class JwwFileReader
{
    /// <summary>
    /// The third field of a block definition is compared with this value: on a match, a 64-bit
    /// creation time follows; otherwise the field itself is the time, taken as a signed 32-bit
    /// value.
    /// </summary>
    private const uint Time64Marker = 0x8000_000A;

    /// <summary>
    /// Opens the file read-only with FileShare.Read, so other readers can still open it, and
    /// disposes the stream once the stream overload returns or throws. A null name throws before
    /// any file access.
    /// </summary>
    public static JwwDocument Read(string fileName)
    {
        if (fileName == null) {
            throw new ArgumentNullException(nameof(fileName));
        }

        using var stream = new FileStream(
            fileName,
            FileMode.Open,
            FileAccess.Read,
            FileShare.Read);
        return Read(stream);
    }

    /// <summary>
    /// The caller keeps ownership of the stream because the reader is created with leaveOpen true.
    /// Any exception from a short or malformed read propagates, so a partially filled document is
    /// never returned.
    /// </summary>
    public static JwwDocument Read(Stream stream)
    {
        if (stream == null) {
            throw new ArgumentNullException(nameof(stream));
        }

        using var reader = new JwwBinaryReader(stream, leaveOpen: true);
        // The length test covers a short read on a stream of fewer than 8 bytes, before the bytes
        // are compared with the signature.
        byte[] bytes = reader.ReadBytes(8);
        if (bytes.Length != 8 ||
            Encoding.ASCII.GetString(bytes) != "JwwData.") {
            throw new InvalidDataException("The file is not a JWW drawing.");
        }

        var document = new JwwDocument {
            Header = ReadHeader(reader),
        };
        // The entity list and then the block list follow the header in this order, and both use
        // the header version for their layouts.
        ReadEntityList(reader, document.Header.Version, document.Entities);
        ReadBlockList(reader, document.Header.Version, document.Blocks);
        // Files below version 700 end after the block list, so nothing further is read from them.
        if (document.Header.Version >= 700) {
            ReadImages(reader, document.Images);
        }

        return document;
    }

    private static JwwHeader ReadHeader(JwwBinaryReader reader)
    {
        // Starting from CreateDefault means that fields found only in newer versions keep their
        // default values when an older file omits them.
        var header = JwwHeader.CreateDefault();
        header.Version = reader.ReadUInt32();
        // Version 0 and anything above 10000 are rejected, for example 10001; a version such as
        // 700 passes.
        if (header.Version == 0 || header.Version > 10000) {
            throw new InvalidDataException(
                "Unsupported JWW data version: " + header.Version);
        }

        header.Memo = reader.ReadMfcString();
        header.PaperSize = reader.ReadUInt32();
        header.CurrentLayerGroup = reader.ReadUInt32();
        // Each of the 16 groups stores state, current layer, scale and protection (20 bytes), then
        // 16 layer state and protection pairs (128 bytes). That gives 148 bytes per group and 2368
        // bytes in all.
        for (int group = 0; group < 16; group++) {
            header.GroupStates[group] = reader.ReadUInt32();
            header.CurrentLayers[group] = reader.ReadUInt32();
            header.GroupScales[group] = reader.ReadDouble();
            header.GroupProtection[group] = reader.ReadUInt32();
            for (int layer = 0;
                 layer < 16;
                 layer++) {
                header.LayerStates[group, layer] = reader.ReadUInt32();
                header.LayerProtection[group, layer] = reader.ReadUInt32();
            }
        }

        // These 14 uint32 values are consumed and discarded only so that the dimension settings
        // that follow line up.
        SkipUInt32(reader, 14);
        for (int i = 0; i < 5; i++) {
            header.DimensionSettings[i] = reader.ReadUInt32();
        }
        // One more uint32 between the dimension settings and the maximum line width is read and
        // discarded.
        reader.ReadUInt32();

        header.MaxLineWidth = reader.ReadUInt32();
        header.PrintOriginX = reader.ReadDouble();
        header.PrintOriginY = reader.ReadDouble();
        header.PrintScale = reader.ReadDouble();
        header.PrintSettings = reader.ReadUInt32();
        header.GridMode = reader.ReadUInt32();
        header.GridDisplayMinimum = reader.ReadDouble();
        header.GridX = reader.ReadDouble();
        header.GridY = reader.ReadDouble();
        header.GridBaseX = reader.ReadDouble();
        header.GridBaseY = reader.ReadDouble();

        // The 256 layer names are stored group by group, and the 16 group names follow them.
        for (int group = 0; group < 16; group++) {
            for (int layer = 0;
                 layer < 16;
                 layer++) {
                header.LayerNames[group, layer] = reader.ReadMfcString();
            }
        }
        for (int group = 0; group < 16; group++) {
            header.GroupNames[group] = reader.ReadMfcString();
        }

        header.ShadowLevel = reader.ReadDouble();
        header.ShadowMove = reader.ReadDouble();
        header.ShadowFlag = reader.ReadUInt32();
        header.WallShadowLevel = reader.ReadDouble();
        // Sky fields exist only from version 300; older files go straight on to Unit3D.
        if (header.Version >= 300) {
            header.SkyLevel = reader.ReadDouble();
            header.SkyArcRadius = reader.ReadDouble();
        }

        header.Unit3D = reader.ReadUInt32();
        header.ViewScale = reader.ReadDouble();
        header.ViewOriginX = reader.ReadDouble();
        header.ViewOriginY = reader.ReadDouble();
        header.RangeScale = reader.ReadDouble();
        header.RangeOriginX = reader.ReadDouble();
        header.RangeOriginY = reader.ReadDouble();

        // Version 300 and later store 8 mark-jump entries, each with a layer group, then 3
        // doubles, 1 uint32 and 2 doubles that are discarded, then the text background settings.
        // Older files store 4 entries without a layer group, so entries 4 to 7, the layer groups
        // and the text background keep their CreateDefault values.
        if (header.Version >= 300) {
            for (int i = 0; i < 8; i++) {
                header.MarkJumpScale[i] = reader.ReadDouble();
                header.MarkJumpOriginX[i] = reader.ReadDouble();
                header.MarkJumpOriginY[i] = reader.ReadDouble();
                header.MarkJumpLayerGroup[i] = reader.ReadUInt32();
            }
            SkipDouble(reader, 3);
            reader.ReadUInt32();
            SkipDouble(reader, 2);
            header.TextBackgroundMargin = reader.ReadDouble();
            header.TextBackgroundFlags = reader.ReadUInt32();
        }
        else {
            for (int i = 0; i < 4; i++) {
                header.MarkJumpScale[i] = reader.ReadDouble();
                header.MarkJumpOriginX[i] = reader.ReadDouble();
                header.MarkJumpOriginY[i] = reader.ReadDouble();
            }
        }

        for (int i = 0; i < 10; i++) {
            header.DoubleLineOffsets[i] = reader.ReadDouble();
        }
        header.DoubleLineStopLength = reader.ReadDouble();
        for (int i = 0; i < 10; i++) {
            header.ScreenColors[i] = reader.ReadUInt32();
            header.ScreenWidths[i] = reader.ReadUInt32();
        }
        for (int i = 0; i < 10; i++) {
            header.PrintColors[i] = reader.ReadUInt32();
            header.PrintWidths[i] = reader.ReadUInt32();
            header.PrintPointRadii[i] = reader.ReadDouble();
        }

        // The line-type tables are read row by row: 8×4 regular, 5×5 random and 4×4 double line
        // types, which is 32 + 25 + 16 = 73 uint32 values.
        ReadUIntMatrix(reader, header.RegularLineTypes, 8, 4);
        ReadUIntMatrix(reader, header.RandomLineTypes, 5, 5);
        ReadUIntMatrix(reader, header.DoubleLineTypes, 4, 4);

        header.DrawScreenPoints = reader.ReadUInt32();
        header.DrawPrintPoints = reader.ReadUInt32();
        header.BitmapFirst = reader.ReadUInt32();
        for (int i = 0; i < 8; i++) {
            header.DrawingFlags[i] = reader.ReadUInt32();
        }

        // The version gates are cumulative: a version 230 file reads the 223, 225 and 230 blocks
        // but not the 420 block. Each block sits at a fixed place, so the checks must stay in
        // ascending order.
        if (header.Version >= 223) {
            header.DrawTime = reader.ReadUInt32();
            header.EyeInitialized = reader.ReadUInt32();
            for (int i = 0; i < 3; i++) {
                header.EyeHorizontalRaw[i] = reader.ReadUInt32();
            }
            for (int i = 0; i < 5; i++) {
                header.EyeValues[i] = reader.ReadDouble();
            }
        }
        if (header.Version >= 225) {
            for (int i = 0; i < 4; i++) {
                header.LastDimensions[i] = reader.ReadDouble();
            }
        }
        if (header.Version >= 230) {
            header.SolidCustomColorFlag = reader.ReadUInt32();
            header.SolidCustomColor = reader.ReadUInt32();
        }
        // The SXF color tables hold 257 entries. The first pass reads the screen color and width
        // pairs for all of them, and only then does the second pass read name, print color, width
        // and radius for each. The two passes cannot be merged without changing the byte order.
        if (header.Version >= 420) {
            for (int i = 0; i < 257; i++) {
                header.SxfScreenColors[i] = reader.ReadUInt32();
                header.SxfScreenWidths[i] = reader.ReadUInt32();
            }
            for (int i = 0; i < 257; i++) {
                header.SxfColorNames[i] = reader.ReadMfcString();
                header.SxfPrintColors[i] = reader.ReadUInt32();
                header.SxfPrintWidths[i] = reader.ReadUInt32();
                header.SxfPrintPointRadii[i] = reader.ReadDouble();
            }
            // A 33×4 matrix comes first. Then each of the 33 line types has a name, a segment
            // count and exactly 10 pitch doubles, whatever its segment count says.
            ReadUIntMatrix(reader, header.SxfLineTypes, 33, 4);
            for (int i = 0; i < 33; i++) {
                header.SxfLineTypeNames[i] = reader.ReadMfcString();
                header.SxfLineTypeSegmentCounts[i] = reader.ReadUInt32();
                for (int j = 0; j < 10; j++) {
                    header.SxfLineTypePitches[i, j] = reader.ReadDouble();
                }
            }
        }

        // The text settings are read for every version, after all the version-gated blocks.
        for (int i = 0; i < 10; i++) {
            header.TextWidths[i] = reader.ReadDouble();
            header.TextHeights[i] = reader.ReadDouble();
            header.TextSpacings[i] = reader.ReadDouble();
            header.TextColors[i] = reader.ReadUInt32();
        }
        header.CurrentTextWidth = reader.ReadDouble();
        header.CurrentTextHeight = reader.ReadDouble();
        header.CurrentTextSpacing = reader.ReadDouble();
        header.CurrentTextColor = reader.ReadUInt32();
        header.CurrentTextType = reader.ReadUInt32();
        header.TextArrangeLineGap = reader.ReadDouble();
        header.TextArrangeCharacterCount = reader.ReadDouble();
        header.TextBaseOffsetFlags = reader.ReadUInt32();
        for (int i = 0; i < 3; i++) {
            header.TextBaseOffsetX[i] = reader.ReadDouble();
        }
        for (int i = 0; i < 3; i++) {
            header.TextBaseOffsetY[i] = reader.ReadDouble();
        }

        return header;
    }

    /// <summary>
    /// The count is a ulong from ReadCount, and values above int.MaxValue are rejected before any
    /// entity is read. Null tokens are skipped, so the target can end up with fewer items than the
    /// count. A reference token adds the already-built instance again, so the same object can
    /// appear more than once. A count of 0 leaves the target unchanged.
    /// </summary>
    private static void ReadEntityList(
        JwwBinaryReader reader,
        uint version,
        ICollection<JwwEntity> target)
    {
        ulong count = reader.ReadCount();
        if (count > int.MaxValue) {
            throw new InvalidDataException(
                "JWW entity count is too large.");
        }

        for (ulong i = 0; i < count; i++) {
            JwwEntity? entity = ReadEntityObject(reader, version);
            if (entity != null) {
                target.Add(entity);
            }
        }
    }

    /// <summary>
    /// Unlike the entity list, every item here must be a JwwBlockDefinition. A null token or any
    /// other entity type throws, and for a null token the message carries no type name.
    /// </summary>
    private static void ReadBlockList(
        JwwBinaryReader reader,
        uint version,
        ICollection<JwwBlockDefinition> target)
    {
        ulong count = reader.ReadCount();
        if (count > int.MaxValue) {
            throw new InvalidDataException(
                "JWW block count is too large.");
        }

        for (ulong i = 0; i < count; i++) {
            JwwEntity? entity = ReadEntityObject(reader, version);
            if (entity is not JwwBlockDefinition block) {
                throw new InvalidDataException(
                    "The JWW block definition list contains " +
                    entity?.GetType().Name + ".");
            }
            target.Add(block);
        }
    }

    /// <summary>
    /// Returns null for a null token and the previously built object for a reference token, which
    /// must be a JwwEntity. Otherwise it creates a new entity from the class name; an unknown name
    /// throws NotSupportedException and reports the reader position.
    /// </summary>
    private static JwwEntity? ReadEntityObject(
        JwwBinaryReader reader,
        uint version)
    {
        JwwObjectToken token = reader.ReadObjectToken();
        if (token.IsNull) {
            return null;
        }
        if (token.IsReference) {
            return token.ReferencedObject as JwwEntity ??
                throw new InvalidDataException(
                    "A JWW object reference is not an entity.");
        }

        JwwEntity entity = token.ClassName switch {
            "CDataSen" => new JwwLine(),
            "CDataEnko" => new JwwArc(),
            "CDataTen" => new JwwPoint(),
            "CDataMoji" => new JwwText(),
            "CDataSolid" => new JwwSolid(),
            "CDataBlock" => new JwwBlockInsert(),
            "CDataSunpou" => new JwwDimension(),
            "CDataList" => new JwwBlockDefinition(),
            _ => throw new NotSupportedException(
                "Unsupported JWW entity class '" + token.ClassName +
                "' at offset " + reader.Position + "."),
        };

        // Registration comes before the body is read, so the object is already registered while
        // its body is read, including the nested entity list of a block definition.
        reader.RegisterObject(token.ObjectId, entity);
        // Base fields always come first. The body reads that test PenColor or PenStyle rely on
        // those fields having been set here.
        ReadBase(reader, version, entity);
        switch (entity) {
        case JwwLine line:
            ReadLineBody(reader, line);
            break;
        case JwwArc arc:
            arc.CenterX = reader.ReadDouble();
            arc.CenterY = reader.ReadDouble();
            arc.Radius = reader.ReadDouble();
            arc.StartAngle = reader.ReadDouble();
            arc.SweepAngle = reader.ReadDouble();
            arc.TiltAngle = reader.ReadDouble();
            arc.Flatness = reader.ReadDouble();
            arc.FullCircle = reader.ReadUInt32();
            break;
        case JwwPoint point:
            ReadPointBody(reader, point);
            break;
        case JwwText text:
            ReadTextBody(reader, text);
            break;
        case JwwSolid solid:
            solid.Point1X = reader.ReadDouble();
            solid.Point1Y = reader.ReadDouble();
            solid.Point4X = reader.ReadDouble();
            solid.Point4Y = reader.ReadDouble();
            solid.Point2X = reader.ReadDouble();
            solid.Point2Y = reader.ReadDouble();
            solid.Point3X = reader.ReadDouble();
            solid.Point3Y = reader.ReadDouble();
            // The extra color value is present only when the pen color is 10. For example, a solid
            // with PenColor 3 ends after its eight coordinate doubles.
            if (solid.PenColor == 10) {
                solid.Color = reader.ReadUInt32();
            }
            break;
        case JwwBlockInsert block:
            block.X = reader.ReadDouble();
            block.Y = reader.ReadDouble();
            block.ScaleX = reader.ReadDouble();
            block.ScaleY = reader.ReadDouble();
            block.Rotation = reader.ReadDouble();
            block.BlockNumber = reader.ReadUInt32();
            break;
        case JwwDimension dimension:
            // The dimension's parts are embedded without object tokens: each one is read as base
            // plus body straight into the existing sub-object.
            ReadEmbeddedLine(reader, version, dimension.DimensionLine);
            ReadEmbeddedText(reader, version, dimension.DimensionText);
            // From version 420 the dimension adds a 16-bit SxfMode, two extension lines and four
            // points, read in exactly this order.
            if (version >= 420) {
                dimension.SxfMode = reader.ReadUInt16();
                ReadEmbeddedLine(
                    reader,
                    version,
                    dimension.ExtensionLine1);
                ReadEmbeddedLine(
                    reader,
                    version,
                    dimension.ExtensionLine2);
                ReadEmbeddedPoint(
                    reader,
                    version,
                    dimension.DimensionPoint1);
                ReadEmbeddedPoint(
                    reader,
                    version,
                    dimension.DimensionPoint2);
                ReadEmbeddedPoint(
                    reader,
                    version,
                    dimension.ExtensionPoint1);
                ReadEmbeddedPoint(
                    reader,
                    version,
                    dimension.ExtensionPoint2);
            }
            break;
        case JwwBlockDefinition definition:
            definition.Number = reader.ReadInt32();
            // Any nonzero value counts as referenced, for example 2 as well as 1.
            definition.Referenced = reader.ReadInt32() != 0;
            // If the marker equals Time64Marker, 8 more bytes hold the time. Any other value is
            // the time itself, and the unchecked cast turns values with the top bit set negative,
            // for example 0xFFFFFFFF becomes -1. UsesTime64Marker records which form was found.
            uint marker = reader.ReadUInt32();
            if (marker == Time64Marker) {
                definition.CreatedTime = reader.ReadInt64();
                definition.UsesTime64Marker = true;
            }
            else {
                definition.CreatedTime = unchecked((int)marker);
                definition.UsesTime64Marker = false;
            }
            definition.Name = reader.ReadMfcString();
            // The nested entities are read recursively with the same version, and the whole list
            // is consumed before the next block definition starts.
            ReadEntityList(reader, version, definition.Entities);
            break;
        }

        return entity;
    }

    /// <summary>
    /// Reads the prefix shared by every entity: 15 bytes from version 351 on, and 13 bytes before
    /// that because PenWidth is absent. In that case PenWidth is set to 0 and no bytes are consumed
    /// for it.
    /// </summary>
    private static void ReadBase(
        JwwBinaryReader reader,
        uint version,
        JwwEntity entity)
    {
        entity.CurveGroup = reader.ReadUInt32();
        entity.PenStyle = reader.ReadByte();
        entity.PenColor = reader.ReadUInt16();
        entity.PenWidth = version >= 351 ? reader.ReadUInt16() : (ushort)0;
        entity.Layer = reader.ReadUInt16();
        entity.LayerGroup = reader.ReadUInt16();
        entity.Flags = reader.ReadUInt16();
    }

    private static void ReadLineBody(JwwBinaryReader reader, JwwLine line)
    {
        line.StartX = reader.ReadDouble();
        line.StartY = reader.ReadDouble();
        line.EndX = reader.ReadDouble();
        line.EndY = reader.ReadDouble();
    }

    private static void ReadPointBody(JwwBinaryReader reader, JwwPoint point)
    {
        point.X = reader.ReadDouble();
        point.Y = reader.ReadDouble();
        point.Temporary = reader.ReadUInt32();
        // A PenStyle of 100 extends the point body with a code, a rotation and a scale; points
        // with any other style end after Temporary.
        if (point.PenStyle == 100) {
            point.Code = reader.ReadUInt32();
            point.Rotation = reader.ReadDouble();
            point.Scale = reader.ReadDouble();
        }
    }

    /// <summary>
    /// The fixed part comes first: four coordinates, the type, the sizes, the spacing and the
    /// angle. The font name and the text are two variable-length strings read last.
    /// </summary>
    private static void ReadTextBody(JwwBinaryReader reader, JwwText text)
    {
        text.StartX = reader.ReadDouble();
        text.StartY = reader.ReadDouble();
        text.EndX = reader.ReadDouble();
        text.EndY = reader.ReadDouble();
        text.TextType = reader.ReadUInt32();
        text.SizeX = reader.ReadDouble();
        text.SizeY = reader.ReadDouble();
        text.Spacing = reader.ReadDouble();
        text.AngleDegrees = reader.ReadDouble();
        text.FontName = reader.ReadMfcString();
        text.Text = reader.ReadMfcString();
    }

    /// <summary>
    /// The embedded readers fill an existing object instead of creating one, and that object is
    /// never registered with the reader. No token is read, because dimension parts are stored
    /// inline.
    /// </summary>
    private static void ReadEmbeddedLine(
        JwwBinaryReader reader,
        uint version,
        JwwLine line)
    {
        ReadBase(reader, version, line);
        ReadLineBody(reader, line);
    }

    private static void ReadEmbeddedPoint(
        JwwBinaryReader reader,
        uint version,
        JwwPoint point)
    {
        ReadBase(reader, version, point);
        ReadPointBody(reader, point);
    }

    private static void ReadEmbeddedText(
        JwwBinaryReader reader,
        uint version,
        JwwText text)
    {
        ReadBase(reader, version, text);
        ReadTextBody(reader, text);
    }

    /// <summary>
    /// The image count is a plain int32, not a ReadCount value. A negative count throws, and 0 adds
    /// nothing.
    /// </summary>
    private static void ReadImages(
        JwwBinaryReader reader,
        ICollection<JwwImage> images)
    {
        int count = reader.ReadInt32();
        if (count < 0) {
            throw new InvalidDataException("JWW image count is invalid.");
        }

        for (int i = 0; i < count; i++) {
            string name = reader.ReadMfcString();
            int size = reader.ReadInt32();
            // The size is checked against the bytes left in the stream before allocating. For
            // example, with 100 bytes left a size of 200 throws InvalidDataException.
            if (size < 0 || size > reader.Length - reader.Position) {
                throw new InvalidDataException(
                    "JWW image size is invalid.");
            }
            byte[] data = reader.ReadBytes(size);
            // A read that still comes back short ends with EndOfStreamException rather than
            // storing a truncated image.
            if (data.Length != size) {
                throw new EndOfStreamException();
            }
            images.Add(new JwwImage {
                Name = name,
                Data = data,
            });
        }
    }

    /// <summary>
    /// Reads and discards values only to advance the reader past unused fields; a count of 0 reads
    /// nothing.
    /// </summary>
    private static void SkipUInt32(JwwBinaryReader reader, int count)
    {
        for (int i = 0; i < count; i++) {
            reader.ReadUInt32();
        }
    }

    private static void SkipDouble(JwwBinaryReader reader, int count)
    {
        for (int i = 0; i < count; i++) {
            reader.ReadDouble();
        }
    }

    /// <summary>
    /// Fills the target row by row. The target must be at least rows × columns in size, or indexing
    /// throws IndexOutOfRangeException.
    /// </summary>
    private static void ReadUIntMatrix(
        JwwBinaryReader reader,
        uint[,] target,
        int rows,
        int columns)
    {
        for (int row = 0; row < rows; row++) {
            for (int column = 0; column < columns; column++) {
                target[row, column] = reader.ReadUInt32();
            }
        }
    }
}
