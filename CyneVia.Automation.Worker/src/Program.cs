/*
 * Runs a worker process that reads a JSON request file, passes it to CadApiService, writes the
 * JSON result to a second file, and exits with 0 on success or 1 on error. The "--file-output"
 * form takes file requests of up to 1,000,000 bytes, and the two-argument form takes worker input
 * of up to 200,000,000 bytes.
 */
using System.Text.Json;
using CyneVia.Api;
using static CyneVia.Automation.CadApiService;

RalveLin.SettingsGlobalFileName.neverSaveGlobalSettings = true;
static int Run(string[] args)
{
    if (args.Length == 3 && args[0] == "--file-output")
    {
        FileWorkerOutput output;
        try
        {
            // The size is checked before reading, so an oversized request is never loaded.
            if (new FileInfo(args[1]).Length > 1_000_000)
                throw new IOException("Invalid file request size.");
            var input = JsonSerializer.Deserialize<FileWorkerInput>(File.ReadAllText(args[1]), LocalProtocol.Json)
                ?? throw new IOException("Invalid file request.");
            output = ExecuteFileWorker(input);
        }
        catch (Exception ex)
        {
            // Every failure, including a null deserialization, still produces a response file,
            // with empty results.
            output = new FileWorkerOutput([], "worker_failed", ex.Message);
        }

        File.WriteAllText(args[2], JsonSerializer.Serialize(output, LocalProtocol.Json));
        return output.ErrorCode is null ? 0 : 1;
    }

    // Any other argument shape exits with 64 and writes no file.
    if (args.Length != 2)
        return 64;
    try
    {
        if (new FileInfo(args[0]).Length > 200_000_000)
            throw new IOException("Input exceeds worker limit.");
        var input = JsonSerializer.Deserialize<WorkerInput>(File.ReadAllText(args[0]), LocalProtocol.Json)
            ?? throw new IOException("Invalid worker input.");
        var output = ExecuteWorker(input);
        File.WriteAllText(args[1], JsonSerializer.Serialize(output, LocalProtocol.Json));
        return output.ErrorCode is null ? 0 : 1;
    }
    catch (Exception ex)
    {
        // A CadApiException keeps its own code, and other exceptions become "operation_failed".
        File.WriteAllText(args[1], JsonSerializer.Serialize(new WorkerOutput([], [], (ex as CadApiException)?.Code ?? "operation_failed", ex.Message), LocalProtocol.Json));
        return 1;
    }
}
return Run(args);
