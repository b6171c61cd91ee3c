/*
 * One field name and its value, used at both document and page level.
 */
namespace prireVia.Common
{
    public class CkDocumentFields
    {
        public string FieldName { get; set; }
        public string FieldValue { get; set; }
    }
}
