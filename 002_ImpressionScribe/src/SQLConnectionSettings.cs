/*
 * Carries SQL connection fields that are stored and restored as compact JSON text.
 */
using Newtonsoft.Json;

namespace ImpressionScribe
{
  internal class SQLConnectionSettings
  {
    public string DataSource { get; set; } = string.Empty;
    public string Catalog { get; set; } = string.Empty;
    public string Username { get; set; } = string.Empty;
    public string Password { get; set; } = string.Empty;
    public bool EncryptConnection { get; set; }
    public bool TrustServerCertificate { get; set; }
    public static SQLConnectionSettings FromJSON(string connectionString)
    {
      try
      {
        // Malformed input or JSON null yields an instance with empty strings and false flags
        // rather than an exception or null.
        return JsonConvert.DeserializeObject<SQLConnectionSettings>(connectionString) ?? new SQLConnectionSettings();
      }
      catch
      {
        return new SQLConnectionSettings();
      }
    }
    public string ToJSON()
    {
      try
      {
        return JsonConvert.SerializeObject(this, Formatting.None);
      }
      catch
      {
        // Serialization failure gives an empty string instead of throwing.
        return string.Empty;
      }
    }
  }
}
