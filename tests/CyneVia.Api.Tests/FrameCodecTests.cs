/*
 * Checks LocalProtocol's framing: each message is a four-byte little-endian length prefix followed
 * by a UTF-8 JSON body with camelCase names. A written request reads back equal. The one-MiB cap
 * holds on both sides: on writing before any byte goes out, and on reading from the prefix alone.
 * A JSON null body is refused.
 */
using System.Buffers.Binary;
using System.Text;
using CyneVia.Api;

namespace CyneVia.Api.Tests;

public class FrameCodecTests
{
    [Fact]
    public async Task A_request_written_as_a_frame_reads_back_with_its_length_prefix()
    {
        var stream = new MemoryStream();
        var request = new HistoryRequest("doc", 7, "op");
        await LocalProtocol.WriteAsync(stream, request, CancellationToken.None);

        var bytes = stream.ToArray();
        Assert.Equal(bytes.Length - 4, BinaryPrimitives.ReadInt32LittleEndian(bytes));
        Assert.StartsWith("{\"documentId\":\"doc\"", Encoding.UTF8.GetString(bytes, 4, bytes.Length - 4));
        // WriteAsync leaves the position at the end; without the rewind the read would find no
        // bytes.
        stream.Position = 0;
        Assert.Equal(request, await LocalProtocol.ReadAsync<HistoryRequest>(stream, CancellationToken.None));
    }

    [Fact]
    public async Task A_message_over_one_MiB_is_not_written()
    {
        var stream = new MemoryStream();
        var error = await Assert.ThrowsAsync<CadApiException>(() =>
            LocalProtocol.WriteAsync(stream, new string('x', LocalProtocol.MaximumMessageBytes), CancellationToken.None));
        Assert.Equal("message_too_large", error.Code);
        Assert.Equal(0, stream.Length);
    }

    [Fact]
    public async Task An_oversized_length_prefix_is_rejected_before_the_body_is_read()
    {
        var frame = new byte[4];
        BinaryPrimitives.WriteInt32LittleEndian(frame, LocalProtocol.MaximumMessageBytes + 1);
        var error = await Assert.ThrowsAsync<CadApiException>(() =>
            LocalProtocol.ReadAsync<HistoryRequest>(new MemoryStream(frame), CancellationToken.None));
        Assert.Equal("invalid_message", error.Code);
    }

    [Fact]
    public async Task A_json_null_body_is_an_invalid_message()
    {
        // Bytes 4, 0, 0, 0 are a little-endian length of 4, the size of "null".
        var frame = new byte[] { 4, 0, 0, 0 }.Concat(Encoding.UTF8.GetBytes("null")).ToArray();
        var error = await Assert.ThrowsAsync<CadApiException>(() =>
            LocalProtocol.ReadAsync<HistoryRequest>(new MemoryStream(frame), CancellationToken.None));
        Assert.Equal("invalid_message", error.Code);
        Assert.Equal("Empty message.", error.Message);
    }
}
