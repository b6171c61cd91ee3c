/*
 * Runs field voting on a batch with one document and one page, the way a workset's rules run it.
 * NewPage builds the batch, document and page and links them both ways, with two field
 * definitions: InvoiceNo at document scope and Total at page scope. Run passes a rule name and its
 * parameters to boxOfRules.ExecuteRule and returns the text the rule leaves. Proposals collect on
 * the document, from FieldsProposeFromJson or from FieldProposeValue directly, and resolving them
 * yields one ThFieldVoteResult per field, which Result reads back.
 */
using DraviVo;
using talvaTia;
using Xunit;

namespace Functions.Tests
{
    /// <summary>Field voting as a workset runs it: the rules FieldsProposeFromJson and FieldsResolveVotes on a page of a batch.</summary>
    public class FieldVotingTests
    {
        /// <summary>
        /// Forces TestEnv's static setup of root and master key before any batch is built.
        /// </summary>
        public FieldVotingTests() => TestEnv.Init();

        private static alreTra.rulesContext NewPage()
        {
            var batch = new ThBatch { WorksetName = "Invoices", BatchName = "vote" };
            batch.FieldsDefinition = new List<ThField>
            {
                new ThField { FieldName = "InvoiceNo", FieldScope = "Document" },
                new ThField { FieldName = "Total", FieldScope = "Page" },
            };
            var doc = new ThDocument { DocumentClass = "Invoice", DocumentOrder = 1 };
            // The parent link and the Pages/Documents collections are each set, so the page and
            // document can reach the batch's field definitions.
            doc.BatchParentSet(batch);
            var page = new ThDocumentPage { PageOrder = 1 };
            page.DocumentParentSet(doc);
            doc.Pages.Add(page);
            batch.Documents.Add(doc);
            return new alreTra.rulesContext { ckBatch = batch, ckDocument = doc, ckPage = page };
        }

        private static string Run(alreTra.rulesContext ctx, string rule, string text, params string[] parameters)
        {
            string err = "";
            // A failing rule fails the test with its error. text is passed by ref, so
            // FieldsResolveVotes' summary comes back through it.
            Assert.True(alreTra.boxOfRules.ExecuteRule(rule, parameters, ref text, ctx, false, ref err), err);
            return text;
        }

        /// <summary>
        /// Single fails unless exactly one result exists for the field.
        /// </summary>
        private static ThFieldVoteResult Result(alreTra.rulesContext ctx, string field)
            => ctx.ckDocument.FieldVoteResults.Single(r => r.FieldName == field);

        [Fact]
        public void Proposals_from_two_sources_are_resolved_and_the_winner_is_set()
        {
            var ctx = NewPage();
            // "OCR" is the source and "60" the confidence given to bare values such as Total's
            // "56.70". InvoiceNo's 0.8 counts as 80.
            Run(ctx, "FieldsProposeFromJson", "{\"InvoiceNo\":{\"value\":\"F-1\",\"confidence\":0.8},\"Total\":\"56.70\",\"Unknown\":\"x\"}", "OCR", "60");
            // With no default confidence given, "90%" reads as 90 and a score of 95 as 95;
            // InvoiceNo "f-1 " groups with "F-1".
            Run(ctx, "FieldsProposeFromJson", "{\"InvoiceNo\":{\"value\":\"f-1 \",\"conf\":\"90%\"},\"Total\":{\"value\":\"56.10\",\"score\":95}}", "AI");
            Assert.Equal(4, ctx.ckDocument.FieldProposals.Count);   // the undefined field is not proposed

            // Threshold 70, default strategy, auto-set, consensus share 70.
            string summary = Run(ctx, "FieldsResolveVotes", "", "70", "", "true", "70");
            Assert.Contains("[InvoiceNo#1] Accepted", summary);

            var inv = Result(ctx, "InvoiceNo");
            Assert.Equal(ThFieldVoteStatus.Accepted, inv.Status);
            // Noisy-OR: 1 - (1 - 0.8)(1 - 0.9) = 0.98, giving 98.
            Assert.Equal(98m, Math.Round(inv.Confidence, 2));            // noisy-OR of 80 and 90
            Assert.Equal(new[] { "AI", "OCR" }, inv.Contributors);      // heaviest first
            var set = ctx.ckDocument.Fields.Single(f => f.FieldName == "InvoiceNo");
            Assert.Equal("f-1 ", set.FieldValue);                       // the heaviest proposal's own text
            Assert.Equal("VOTE:AI+OCR", set.FieldSource);

            // 56.10 (95) beats 56.70 (60) but holds only 61% of the weight: not accepted, not set.
            var total = Result(ctx, "Total");
            Assert.Equal(ThFieldVoteStatus.BelowThreshold, total.Status);
            Assert.Equal("56.10", total.WinningValue);
            Assert.False(total.ValueWasSet);
            Assert.DoesNotContain(ctx.ckPage.Fields, f => f.FieldName == "Total");
        }

        [Fact]
        public void Strategies_and_thresholds_decide_between_the_same_proposals()
        {
            var ctx = NewPage();
            var doc = ctx.ckDocument;
            // A success of 0 leaves the weight equal to the confidence, as the sums below show.
            doc.FieldProposeValue("Total", 1, "10", "A", 95, 0);
            doc.FieldProposeValue("Total", 1, "12", "B", 60, 0);
            doc.FieldProposeValue("Total", 1, "12", "C", 50, 0);

            string Winner(string strategy)
            {
                // Each call resolves again with auto-set off, so the same three proposals are
                // reused every time.
                Run(ctx, "FieldsResolveVotes", "", "70", strategy, "false");
                var r = Result(ctx, "Total");
                return r.Status + " " + r.WinningValue;
            }
            // HighestConfidence picks the single 95; MajorityVote picks 12 with two votes against
            // one.
            Assert.Equal("Accepted 12", Winner("WeightedConsensus"));   // 110 against 95; noisy-OR 80
            Assert.Equal("Accepted 10", Winner("HighestConfidence"));
            Assert.Equal("Accepted 12", Winner("MajorityVote"));

            string err = "";
            // The margin is 110 - 95 = 15, short of the 20 required.
            Assert.True(doc.FieldResolveVotes("Total", 1, new ThFieldVotingOptions { MinMarginOverRunnerUp = 20, AutoSetOnAccept = false }, out var byMargin, ref err));
            Assert.Equal(ThFieldVoteStatus.BelowThreshold, byMargin.Status);   // margin 15

            // Success folds into the weight: 90% sure but 50% successful weighs 45.
            doc.FieldProposeValue("InvoiceNo", 1, "F-9", "OCR", 90, 50);
            // 90 × 50% = 45, below the default threshold. ClearProposalsAfterResolve empties the
            // proposals, so the next resolve finds none.
            Assert.True(doc.FieldResolveVotes("InvoiceNo", 1, new ThFieldVotingOptions { ClearProposalsAfterResolve = true }, out var folded, ref err));
            Assert.Equal(ThFieldVoteStatus.BelowThreshold, folded.Status);
            Assert.Equal(45m, folded.Confidence);
            Assert.Empty(doc.FieldProposalsGet("InvoiceNo", 1));
            Assert.True(doc.FieldResolveVotes("InvoiceNo", 1, out var none, ref err));
            Assert.Equal(ThFieldVoteStatus.NoProposals, none.Status);

            // A field with no definition can be neither proposed nor resolved.
            Assert.False(doc.FieldProposeValue("Missing", 1, "x", "A", 90, 0, "", ref err));
            Assert.False(doc.FieldResolveVotes("Missing", 1, out _, ref err));
        }
    }
}
