using System.ComponentModel.DataAnnotations;
using System.Collections.Generic;

namespace Registration.PublicRegistration.Client.NetFramework {
    using System = global::System;
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "14.0.8.0 (NJsonSchema v11.0.1.0 (Newtonsoft.Json v13.0.0.0))")]
    public class SerialNumberRegistration
    {
        [System.Text.Json.Serialization.JsonPropertyName("errors")]
        public System.Collections.Generic.IDictionary<string, string>? Errors { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("error")]
        public string? Error { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("serialNumber")]
        [System.ComponentModel.DataAnnotations.Required]
        public string SerialNumber { get; set; } = default!;

        [System.Text.Json.Serialization.JsonPropertyName("registered")]
        public System.DateTimeOffset? Registered { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("licenseTypeID")]
        public System.Guid? LicenseTypeID { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("licenseTypeName")]
        public string? LicenseTypeName { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("unlock")]
        public string? Unlock { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("expirationDate")]
        public System.DateTimeOffset? ExpirationDate { get; set; } 

        [System.Text.Json.Serialization.JsonPropertyName("isTrial")]
        public bool? IsTrial { get; set; } 

    
    }
}
