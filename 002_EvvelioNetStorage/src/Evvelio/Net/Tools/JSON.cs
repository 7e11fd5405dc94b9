using System.Collections;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Evvelio.Net.Tools
{
    /// <summary>
    /// Decodes JSON text into Hashtable (objects), ArrayList (arrays) and plain values; the parsing
    /// is Newtonsoft.Json's.
    /// </summary>
    public static class JSON
    {
        /// <summary>
        /// Returns null when the text is not JSON.
        /// </summary>
        public static object JsonDecode(string json)
        {
            try
            {
                return ToObject(JToken.ReadFrom(new JsonTextReader(new System.IO.StringReader(json)) { DateParseHandling = DateParseHandling.None }));
            }
            catch (JsonException)
            {
                return null;
            }
        }

        private static object ToObject(JToken token)
        {
            if (token is JObject)
            {
                var table = new Hashtable();
                foreach (JProperty property in ((JObject)token).Properties())
                    table[property.Name] = ToObject(property.Value);
                return table;
            }
            if (token is JArray)
            {
                var list = new ArrayList();
                foreach (JToken item in (JArray)token)
                    list.Add(ToObject(item));
                return list;
            }
            return ((JValue)token).Value;
        }
    }
}
