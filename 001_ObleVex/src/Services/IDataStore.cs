/*
 * Declares a generic asynchronous store for items of type T, keyed by string id, with add, update,
 * delete and fetch operations.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ObleVex.Services
{
    public interface IDataStore<T>
    {
        Task<bool> AddItemAsync(T item);
        Task<bool> UpdateItemAsync(T item);
        Task<bool> DeleteItemAsync(string id);
        Task<T> GetItemAsync(string id);
        Task<IEnumerable<T>> GetItemsAsync(bool forceRefresh = false);
    }
}
