/*
 * Runs AddinCatalog over the shipped add-in manifest in a fresh temporary folder for each test.
 * The constructor copies the manifest there and writes a one-byte dll beside it. Each test then
 * loads that folder and reads the per-folder status, while the callback collects every registered
 * add-in, and Dispose deletes the folder with its contents. One test loads the manifest as
 * shipped; the other changes its entry type and expects a licence refusal.
 */
using System.Runtime.CompilerServices;
using CyneVia.Api;

namespace CyneVia.Automation.Tests
{
    /// <summary>AddinCatalog on the Free plan with the addin.json that Customization.Sample ships beside Customization.Sample.dll.</summary>
    public class AddinCatalogTests : IDisposable
    {
        private readonly string folder = Path.Combine(Path.GetTempPath(), "cynevia-addins-" + Guid.NewGuid().ToString("N"));
        private readonly List<LoadedAddin> registered = new();

        public AddinCatalogTests()
        {
            Directory.CreateDirectory(folder);
            File.Copy(ShippedManifest(), Path.Combine(folder, "addin.json"));
            // On Free the code comes from the copy embedded in CyneVia.Automation.dll; the disk file only has to exist.
            File.WriteAllBytes(Path.Combine(folder, "Customization.Sample.dll"), new byte[] { 0 });
        }

        public void Dispose() => Directory.Delete(folder, true);

        /// <summary>
        /// CallerFilePath fills in this source file's path, so the manifest is found two folders up
        /// under Customization.Sample wherever the tests run from.
        /// </summary>
        private static string ShippedManifest([CallerFilePath] string source = "") =>
            Path.Combine(Path.GetDirectoryName(source), "..", "..", "Customization.Sample", "addin.json");

        [Fact]
        public void ShippedManifestLoadsTheBundledSampleOnFree()
        {
            using var catalog = new AddinCatalog(null, registered.Add);

            catalog.Load(new[] { folder });

            Assert.Equal("loaded", Assert.Single(catalog.Statuses).State);
            LoadedAddin sample = Assert.Single(registered);
            Assert.Equal(AddinCatalog.BundledSampleId, sample.Id);
            RibbonTab tab = Assert.Single(sample.Tabs);
            Assert.Equal(10, tab.Panels.Sum(panel => panel.Buttons.Length));
        }

        [Fact]
        public void FreeRefusesAManifestNamingAnotherEntryType()
        {
            // Only the entry type name changes; the rest of the manifest stays as shipped.
            File.WriteAllText(Path.Combine(folder, "addin.json"), File.ReadAllText(ShippedManifest()).Replace("Customization.Sample.SampleAddin", "Customization.Sample.Other"));
            using var catalog = new AddinCatalog(null, registered.Add);

            catalog.Load(new[] { folder });

            Assert.Equal("license_required", Assert.Single(catalog.Statuses).State);
            Assert.Empty(registered);
        }
    }
}
