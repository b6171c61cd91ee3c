using System.Collections.Generic;
using System.Linq;
using System.Text;
using Amazon.Textract.Model;

namespace Functions
{
    /// <summary>Result of a cloud call (AWS, Azure, Google, Meta): Success says whether Error or Object is meaningful.</summary>
    public class ckAWSResponse
    {
        public bool Success { get; set; }
        public string Error { get; set; } = "";
        public object Object { get; set; }
    }

    /// <summary>A Textract form field: the KEY block of a KEY_VALUE_SET and the VALUE block it points to, with their texts.</summary>
    public class ckAWSField
    {
        public Block Key { get; }
        public Block Value { get; }
        public string KeyText { get; } = "";
        public string ValueText { get; } = "";

        public ckAWSField(Block block, Dictionary<string, Block> blocks)
        {
            if (block?.EntityTypes == null || !block.EntityTypes.Contains("KEY")) return;
            Key = block;
            KeyText = ChildText(block, blocks);
            foreach (var rel in block.Relationships ?? new List<Relationship>())
            {
                if (rel.Type != "VALUE") continue;
                foreach (var id in rel.Ids)
                    if (blocks.TryGetValue(id, out var v)) { Value = v; ValueText = ChildText(v, blocks); }
            }
        }

        /// <summary>Text of a block's CHILD words (and selection marks), space separated.</summary>
        internal static string ChildText(Block block, Dictionary<string, Block> blocks)
        {
            var words = new List<string>();
            foreach (var rel in block.Relationships ?? new List<Relationship>())
            {
                if (rel.Type != "CHILD") continue;
                foreach (var id in rel.Ids)
                {
                    if (!blocks.TryGetValue(id, out var c)) continue;
                    if ((string)c.BlockType == "WORD") words.Add(c.Text);
                    else if ((string)c.BlockType == "SELECTION_ELEMENT") words.Add(c.Text ?? "");
                }
            }
            return string.Join(" ", words.Where(w => !string.IsNullOrEmpty(w)));
        }

        public override string ToString() => "Key: " + KeyText + ", Value: " + ValueText;
    }

    /// <summary>
    /// A Textract table: its CELL blocks in row/column order. ToString gives the layout that
    /// alreTra.ExtractionEngine.TableGetFromAmazonTextractFormat reads ("Table\n====\n", then per row
    /// "Row\n====\n" and the cells as "[text] ").
    /// </summary>
    public class ckAWSTable
    {
        public Geometry Geometry { get; }
        public List<List<string>> Rows { get; } = new List<List<string>>();

        public ckAWSTable(Block block, Dictionary<string, Block> blocks)
        {
            Geometry = block.Geometry;
            var cells = new List<Block>();
            foreach (var rel in block.Relationships ?? new List<Relationship>())
                if (rel.Type == "CHILD")
                    foreach (var id in rel.Ids)
                        if (blocks.TryGetValue(id, out var c) && (string)c.BlockType == "CELL") cells.Add(c);
            foreach (var row in cells.GroupBy(c => c.RowIndex ?? 0).OrderBy(g => g.Key))
                Rows.Add(row.OrderBy(c => c.ColumnIndex ?? 0).Select(c => ckAWSField.ChildText(c, blocks)).ToList());
        }

        public override string ToString()
        {
            var sb = new StringBuilder("Table\n====\n");
            foreach (var row in Rows)
            {
                sb.Append("Row\n====\n");
                foreach (var cell in row) sb.Append('[').Append(cell).Append("] ");
                sb.Append('\n');
            }
            return sb.ToString();
        }
    }
}
