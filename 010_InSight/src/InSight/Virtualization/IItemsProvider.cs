/*
 * Supplies items for virtualized lists: a total count, a page fetch that also returns the overall
 * count, and asynchronous add, insert, remove and clear operations.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace InSight.Virtualization
{
	public interface IItemsProvider<T>
	{
		int FetchCount();

		/// <summary>
		/// Returns one page starting at startIndex and passes back the current overall count
		/// through the out parameter.
		/// </summary>
		IList<T> FetchRange(int startIndex, int pageCount, out int overallCount);

		Task AddAsync(T item);

		Task AddListAsync(List<T> items);
		
		Task InsertAsync(int index, T item);

        Task<bool> RemoveAsync(T item);
        
        Task<bool> RemoveListAsync(List<T> item);

        Task RemoveAtAsync(int index);

        Task ClearAsync();
	}
}
