namespace App.ConcurrencyDemo {

	class ConcurrentPrintDemo
	{
		// Specifies a scheduler that uses no more than two threads.

		// Defines the tasks that run loops.
		private static bool RunTasks()
		{
			// Shared by all ten tasks; every console write and counter update happens under this
			// lock so lines from different tasks do not interleave.
			object lockObj = new object();
			int outputItem = 0;

			// At most two of the ten tasks run at once; the rest wait in the scheduler's queue.
			Functions.LimitedConcurrencyLevelTaskScheduler lcts = new Functions.LimitedConcurrencyLevelTaskScheduler(2);
			System.Collections.Generic.List<System.Threading.Tasks.Task> tasks = new System.Collections.Generic.List<System.Threading.Tasks.Task>();
			System.Threading.Tasks.TaskFactory factory = new System.Threading.Tasks.TaskFactory(lcts);
			System.Threading.CancellationTokenSource cts = new System.Threading.CancellationTokenSource();

			for (int i = 0; i <= 4; i++)
			{
				// Copy of the loop variable so each lambda keeps its own task number instead of
				// the final value of i.
				int iteration = i;
				System.Threading.Tasks.Task t = factory.StartNew(() =>
				{
					for (int output = 0; output < 1000; output++)
					{
						lock (lockObj)
						{
							System.Console.Write("{0} in task t-{1} on thread {2}   ",
								output, iteration, System.Threading.Thread.CurrentThread.ManagedThreadId);
							outputItem++;
							// Breaks the console line after every third entry, counted across all
							// tasks, so line breaks depend on the shared counter.
							if (outputItem % 3 == 0)
								System.Console.WriteLine();
						}
					}
				}, cts.Token);
				tasks.Add(t);
			}

			// Start a second set of tasks that also write to the
			// console.
			for (int i = 0; i <= 4; i++)
			{
				int iteration = i;
				System.Threading.Tasks.Task t1 = factory.StartNew(() =>
				{
					for (int n = 0; n <= 10; n++)
						for (int output = 33; output <= 126; output++)
						{
							lock (lockObj)
							{
								System.Console.Write("'{0}' in task t1-{1} on thread {2}   ",
									System.Convert.ToChar(output), iteration, System.Threading.Thread.CurrentThread.ManagedThreadId);
								outputItem++;
								if (outputItem % 3 == 0)
									System.Console.WriteLine();
							}
						}
				}, cts.Token);
				tasks.Add(t1);
			}

			// Wait for the tasks to complete before displaying a completion message.
			System.Threading.Tasks.Task.WaitAll(tasks.ToArray());
			// Disposed only after WaitAll, since every task was started with this token.
			cts.Dispose();
			System.Console.WriteLine("\n\nSuccessful completion.");
			return true;
		}
	}
}
