/*
 * Exposes an observable image collection as a paged item source: it hands out index slices and
 * raises an event with each slice on a thread-pool task. Every mutation waits on a one-slot
 * semaphore so edits run one at a time, then makes the collection change on the WPF dispatcher
 * thread, then refreshes the cached count. FetchCount and FetchRange never take the lock.
 */
using InSight.Virtualization;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Threading;
using Application = System.Windows.Application;

namespace InSight.ImageFiles
{
    internal class ImageFileProvider : IItemsProvider<ImageFile>
    {
        /// <summary>
        /// Cached size given by FetchCount; it is refreshed after adds, inserts, removes and
        /// clears.
        /// </summary>
        int _count;
        ObservableCollection<ImageFile> _images;

        /// <summary>
        /// One slot, so only one mutation runs at a time; each method releases it in a finally
        /// block so a failed edit does not leave it held.
        /// </summary>
        readonly SemaphoreSlim _lock = new SemaphoreSlim(1, 1);

        /// <summary>
        /// Raised with every slice FetchRange builds, from a thread-pool task, so handlers can run
        /// while the caller is still using the slice.
        /// </summary>
        public event Action<List<ImageFile>> ImagesLoaded;

        public ImageFileProvider(ObservableCollection<ImageFile> images, Action<List<ImageFile>> onImagesLoaded)
        {
            _images = images;
            // Seeds the cache so FetchCount is right before any mutation.
            _count = _images.Count;
            if(onImagesLoaded != null)
            {
                ImagesLoaded += onImagesLoaded;
            }
        }

        public int FetchCount()
        {
            return _count;
        }

        public IList<ImageFile> FetchRange(int startIndex, int pageCount, out int overallCount)
        {
            // Read from the live collection rather than _count, so it can differ from FetchCount
            // while a mutation is in flight.
            overallCount = _images.Count;

            var range = new List<ImageFile>();

            // Stops at the page end or the collection end: with startIndex 20, pageCount 10 and 25
            // items it copies indices 20 to 24, and a start past the end gives an empty list.
            for(var i = startIndex; i < startIndex + pageCount && i < overallCount; i++)
            {
                range.Add(_images[i]);
            }

            // Not awaited; handlers get the same list instance this method returns.
            Task.Run(() => ImagesLoaded?.Invoke(range));

            return range;
        }

        public async Task AddAsync(ImageFile item)
        {
            // Later lines may continue on a pool thread, which is why the collection itself is
            // only touched inside the dispatcher call.
            await _lock.WaitAsync().ConfigureAwait(false);

            try
            {
                await Application.Current.Dispatcher.InvokeAsync(() => _images.Add(item));
                // Runs after the awaited dispatcher work, so the count includes the new item.
                _count = _images.Count;
            }
            finally
            {
                _lock.Release();
            }
        }

        public async Task AddListAsync(List<ImageFile> items)
        {
            await _lock.WaitAsync().ConfigureAwait(false);

            try
            {
                await Application.Current.Dispatcher.InvokeAsync(() => 
                {
                    foreach(var item in items)
                    {
                        _images.Add(item);
                    }                    
                });
                _count = _images.Count;
            }
            finally
            {
                _lock.Release();
            }
        }

        public async Task InsertAsync(int index, ImageFile item)
        {
            await _lock.WaitAsync().ConfigureAwait(false);

            try
            {
                await Application.Current.Dispatcher.InvokeAsync(() => _images.Insert(index, item));
                _count = _images.Count;
            }
            finally
            {
                _lock.Release();
            }
        }

        public async Task<bool> RemoveAsync(ImageFile item)
        {
            await _lock.WaitAsync().ConfigureAwait(false);

            try
            {
                bool isRemoved = false;
                await Application.Current.Dispatcher.InvokeAsync(() =>
                {
                    isRemoved = _images.Remove(item);                    
                });
                _count = _images.Count;
                return isRemoved;
            }
            finally
            {
                _lock.Release();
            }
        }

		public async Task<bool> RemoveListAsync(List<ImageFile> items)
		{
			await _lock.WaitAsync().ConfigureAwait(false);

			try
			{
				// Starts true and ANDs each result: for [a, x] with x absent, a is still removed
				// and false is returned; an empty list returns true.
				bool isRemoved = true;
				await Application.Current.Dispatcher.InvokeAsync(() =>
				{
                    foreach(var item in items)
                    {
						isRemoved &= _images.Remove(item);
					}					
				});
				_count = _images.Count;
				return isRemoved;
			}
			finally
			{
				_lock.Release();
			}
		}

        public async Task RemoveAtAsync(int index)
        {
            await _lock.WaitAsync().ConfigureAwait(false);

            try
            {
                // _count is refreshed only if the dispatcher call completes.
                await Application.Current.Dispatcher.InvokeAsync(() => _images.RemoveAt(index));
                _count = _images.Count;
            }
            finally
            {
                _lock.Release();
            }
        }

        public async Task ClearAsync()
        {
            await _lock.WaitAsync().ConfigureAwait(false);

            try
            {
                // After the clear the count drops to zero.
                await Application.Current.Dispatcher.InvokeAsync(() => _images.Clear());
                _count = _images.Count;
            }
            finally
            {
                _lock.Release();
            }
        }
    }
}
