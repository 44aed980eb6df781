namespace Utility.Web
{
    public class RequestParameter
    {
        private string Key { get; }
        private string Value { get; }

        public const string DELIMITER = "=";

        public RequestParameter(string key, string value)
        {
            this.Key = key;
            this.Value = value;
        }

        public override string ToString()
        {
            // Key is joined as given; the value is URL encoded.
            return Key + "=" + System.Uri.EscapeDataString(Value ?? string.Empty);
        }
    }
}
