/*
 * Records pairing raw JSON data with document or job info, plus a request for one section of a
 * job's data, selected by offset and limit.
 */
namespace CyneVia.Api;
using System.Text.Json;

public sealed record QueryResult(DocumentInfo Document, JsonElement Data);

public sealed record JobDataRequest(
    string JobId,
    string Section = "summary",
    int Offset = 0,
    int Limit = 128);

public sealed record JobDataPage(
    JobInfo Job,
    string Section,
    JsonElement Data,
    int Total,
    int Offset);
