/*
 * Reads a Registration from JSON with default System.Text.Json options and prints its account,
 * product, serial numbers, features, support products and unlock-seed count. It then stamps
 * LastUpdated with the current time and writes the registration out as indented JSON.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.Json;
using Registration.PublicRegistration.Client.NetFramework;

namespace Registration.Example
{
    /// <summary>
    /// Reads a registration JSON, prints it, and writes it back out.
    /// </summary>
    class Program
    {
        static void Main(string[] args)
        {
            // The first argument is the input path and the second the output path; each defaults
            // to a file beside the executable.
            string inFile = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registration.json");
            string outFile = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registration.out.json");

            // The ! only silences the nullable warning; a JSON text of null still gives null here.
            var registration = JsonSerializer.Deserialize<Registration.PublicRegistration.Client.NetFramework.Registration>(File.ReadAllText(inFile))!;
            Console.WriteLine("Account: " + registration.Account?.Name + ", product: " + registration.ProductName + " " + registration.VersionValue);
            // Missing collections are treated as empty, so they print nothing instead of throwing.
            foreach (SerialNumberRegistration serialNumber in registration.SerialNumbers ?? Enumerable.Empty<SerialNumberRegistration>())
            {
                Console.WriteLine("Serial number " + serialNumber.SerialNumber + ": " + serialNumber.LicenseTypeName + ", trial " + serialNumber.IsTrial + ", expires " + serialNumber.ExpirationDate);
            }
            Console.WriteLine("Features: " + string.Join(", ", (registration.RegisteredFeatures ?? Enumerable.Empty<RegisteredFeature>()).Select(feature => feature.FeatureName)));
            Console.WriteLine("Support: " + string.Join(", ", (registration.RegisteredSupportProducts ?? Enumerable.Empty<RegisteredSupportProduct>()).Select(product => product.SupportProductName + " until " + product.ExpirationDate)));
            // Nothing is printed after the colon when UnlockSeeds is null.
            Console.WriteLine("Unlock seeds: " + registration.UnlockSeeds?.Count);

            registration.LastUpdated = DateTimeOffset.Now;
            File.WriteAllText(outFile, JsonSerializer.Serialize(registration, new JsonSerializerOptions { WriteIndented = true }));
            Console.WriteLine("Written: " + outFile);
        }
    }
}
