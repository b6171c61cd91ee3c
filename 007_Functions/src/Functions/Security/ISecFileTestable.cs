/*
 * Contract for an item that describes and asynchronously runs its own test.
 */
namespace Functions.Security;

public interface ISecFileTestable
{
    string TestDisplayName { get; }
    IReadOnlyList<string> DescribeTest();
    Task<SecFileTestResult> TestAsync(SecFileTestContext ctx, CancellationToken ct);
}
