namespace NorroRo.Common
{
    using System.Collections.Generic;
    using System.Text.Json;
    /*
     * es importante saber que no se utizara DataTable por las siguientes razones:
     * 1. DataTable no sondestructuables.
     * 2. Los objetos Dictionary si se destruye por sus cualidades propias.
     */
    public class DynamicFields
    {
        /// <summary>
        /// The index list holds the dynamic field names in order.
        /// </summary>
        public static List<string> DeserializeIndexDynamicFields(string dinamicIndexFields)
        {
            return JsonSerializer.Deserialize<List<string>>(dinamicIndexFields);
        }

        public static string SerializeIndexDynamicFields(List<string> dinamicIndexFields)
        {
            var options = new JsonSerializerOptions();
            options.WriteIndented = false;

            return JsonSerializer.Serialize(dinamicIndexFields, options);
        }

        /// <summary>
        /// Values come back as JsonElement rather than CLR primitives; callers have to read them
        /// through JsonElement.
        /// </summary>
        public static Dictionary<string, dynamic> DeserializeDynamicFields(string dinamicFields)
        {
            return JsonSerializer.Deserialize<Dictionary<string, dynamic>>(dinamicFields);
        }

        public static string SerializeDynamicFields(Dictionary<string, dynamic> dinamicFields)
        {
            var options = new JsonSerializerOptions();
            options.WriteIndented = false;

            return JsonSerializer.Serialize(dinamicFields, options);
        }

    }
}
