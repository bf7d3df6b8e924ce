namespace Registration.PublicRegistration.Client.NetFramework {
    using System = global::System;
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.0.8.0 (NJsonSchema v11.0.1.0 (Newtonsoft.Json v13.0.0.0))")]
    public class UnlockKeySeedValue
    {
        [System.Text.Json.Serialization.JsonPropertyName("serialNumber")]
        public string? SerialNumber { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("seedValue")]
        public string? SeedValue { get; set; } 

    
    }
}
