/*
 * Maps each repository interface to a file-backed implementation and hands out fresh instances on
 * request. One instance of every registered class is built once, when the static table is
 * initialised, and serves only as a prototype. Create looks up the exact requested interface type
 * and asks that prototype for a new object through New, so callers never receive the stored
 * instances. An interface missing from the table causes an InvalidOperationException instead of a
 * null result.
 */
using System;
using System.Collections.Generic;

namespace BrataNia.Client.Sync.Repositories
{
    public class DataFileRepositoryFactory : IRepositoryFactory
    {
        /// <summary>
        /// The key lookup is an exact type match, so a base or derived interface of a registered
        /// key is not resolved. The prototype constructors run here, so FileContainerRepository,
        /// for example, fetches its communicator from the object builder at this point.
        /// </summary>
        static readonly Dictionary<Type,IRepository> factory =
            new Dictionary<Type, IRepository>
                {
                    {typeof (IMatterRepository),new FileMatterRepository()},
                    {typeof (IPrecedentRepository), new FilePrecedentRepository()},
                    {typeof (ICommonLeapDataRepository), new FileCommonLeapDataRepository()},
                    {typeof (IMatterTypeRepository), new FileMatterTypeRepository()},
                    {typeof (IMatterListRepository), new FileMatterListRepository()},
                    {typeof (IInfoRepository), new FileInfoRepository()},
                    {typeof (IRequestRepository), new FileRequestRepository()},
                    {typeof (ILocalRequestRepository), new FileLocalRequestRepository()},
                    {typeof (IResponseRepository), new FileResponseRepository()},
                    {typeof(IPersonRepository), new FilePersonRepository()},
                    {typeof(IDocumentRepository), new FileDocumentRepository()},
                    {typeof(ICardRepository), new FileCardRepository()},
                    {typeof(ILayoutRepository), new FileLayoutRepository()},
                    {typeof(ITableRepository), new FileTableRepository()},
                    {typeof(IStaffRepository), new FileStaffRepository()},
                    {typeof(INamedItemRepository), new FileNamedItemRepository()},
                    {typeof(ISuburbRepository), new FileSuburbRepository()},
                    {typeof(ICustomPrecedentRepository), new FileCustomPrecedentRepository()},
                    {typeof(IContainerRepository), new FileContainerRepository()},
                    {typeof(IImageDocumentFileRepository), new ImageDocumentFileRepository()},
                    {typeof(ISearchRepository), new FileSearchRepository() }

                };
        public T Create<T>() where T : IRepository
        {
            if (factory.ContainsKey(typeof(T)))
            {
                return (T)factory[typeof(T)].New();
            }
            throw new InvalidOperationException(string.Format("repository {0} not registered ", typeof(T)));
        }
    }
}
