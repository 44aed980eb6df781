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
            // Key and value are joined as given, with no URL encoding.
            return Key + "=" + Value;
        }
    }
}
