/*
 * Declares the asynchronous contract a portal client uses for groups, color schemas, users and
 * roles, results, tasks and their state, mappings, Britenex apps with report definitions and data
 * lists, accounts, resources and sync data. Every member returns a Task, so callers await each
 * call. Most read methods are generic, letting the caller choose the concrete type T, constrained
 * where shown to the matching domain interface. Most create methods return the new item's Guid,
 * delete or remove methods taking a single id return a bool, and every update returns a bare Task.
 */
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Interfaces.Crm;
using DalnoFen.Interfaces.Designer;
using DalnoFen.Interfaces.Portal;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Interfaces.Results;
using DalnoFen.Interfaces.Tasks;
using DalnoFen.Types;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace DalnoFen.Portal
{
    public interface IDalnoFenPortalService
    {
        #region Groups

        /// <summary>
        /// The non-nullable since cutoff recurs on the other GetAll reads for schemas, results,
        /// tasks, mappings, Britenex apps and data lists, but not on GetAllUsers or
        /// GetAllUserRoles.
        /// </summary>
        Task<IList<T>> GetAllGroups<T>(DateTimeOffset since)
          where T : IUserGroup;

        Task<T> GetGroup<T>(Guid id)
          where T : IUserGroup;

        Task<Guid> AddGroup(IUserGroup group);

        Task<bool> RemoveGroup(Guid id);

        Task UpdateGroup(IUserGroup group);

        /// <summary>
        /// Group membership takes the user as a Guid, while AddUser, DeleteUser and GetUser work
        /// with string user ids.
        /// </summary>
        Task AddUserToGroup(Guid groupId, Guid userId);

        Task RemoveUserFromGroup(Guid groupId, Guid userId);

        Task AddIxtatoToGroup(Guid appId, Guid groupId);

        Task RemoveIxtatoFromGroup(Guid appId, Guid groupId);

        #endregion Groups

        #region Design

        Task<IList<T>> GetAllColorScheme<T>(DateTimeOffset since)
          where T : IColorSchema;

        Task<T> GetColorSchema<T>(Guid id) where T : IColorSchema;

        Task<Guid> AddColorSchema(IColorSchema schema);

        Task UpdateColorSchema(IColorSchema schema);

        Task<bool> DeleteColorSchema(Guid id);

        #endregion Design

        #region Events

        #endregion Events

        Task<bool> IsAuthenticated();

        /// <summary>
        /// Unlike the other create methods, this returns the new user's id as a string rather than
        /// a Guid.
        /// </summary>
        Task<string> AddUser(IDomainUser user);

        Task UpdateUser(IDomainUser user);

        Task<bool> DeleteUser(string id);

        Task<T> GetMe<T>() where T : IDomainUser;

        Task<IList<T>> GetAllUsers<T>() where T : IDomainUser;

        Task<T> GetUserOfResult<T>(Guid id) where T : IDomainUser;

        /// <summary>
        /// T has no interface constraint here, unlike the other user reads.
        /// </summary>
        Task<IList<T>> GetAllUserRoles<T>();

        Task<IList<T>> GetAllUsersOfRole<T>(Guid roleId) where T : IDomainUser;

        Task AddUserToRole(Guid roleId, Guid userId);

        Task<T> GetUser<T>(string id) where T : IDomainUser;

        Task<IList<T>> GetUpdateHistory<T>(DateTimeOffset since) where T : IChangeTransaction;

        Task<int> GetResultsCount(DateTimeOffset from, DateTimeOffset to);

        Task<IList<T>> GetAllResults<T>(DateTimeOffset since)
          where T : IResult;

        Task<IList<T>> GetAllSendResults<T>(DateTimeOffset since)
          where T : IResult;

        /// <summary>
        /// These per-app overloads add an appId and drop the IResult constraint on T.
        /// </summary>
        Task<IList<T>> GetAllResults<T>(Guid appId, DateTimeOffset since);

        Task<IList<T>> GetAllSendResults<T>(Guid appId, DateTimeOffset since);

        /// <summary>
        /// The caller picks a ResultFormat as well as T, and T is unconstrained.
        /// </summary>
        Task<T> GetResult<T>(Guid id, ResultFormat format);

        Task<Guid> AddResult(IResult result);

        Task<bool> DeleteResult(Guid id);

        Task<IList<T>> ListAllTasks<T>()
          where T : ITask;

        Task<IList<T>> GetAllTasks<T>(DateTimeOffset since)
          where T : ITask;

        Task<Guid> AddTask(ITask task);

        Task<T> GetTask<T>(Guid id) where T : ITask;

        Task<IList<T>> GetDispatchedUsers<T>(Guid taskId) where T : IDomainUser;

        Task UpdateTask(ITask task);

        Task<bool> DeleteTask(Guid id);

        /// <summary>
        /// Recall and publish take the affected users as a list of IDomainUser and return no value,
        /// the same shape as RecallIxtaTo and PublishIxtaTo.
        /// </summary>
        Task RecallTask(Guid id, IList<IDomainUser> users);

        Task PublishTask(Guid id, IList<IDomainUser> users);

        #region Statemachine

        /// <summary>
        /// Task state is read and written through the State type, and GetTaskHistory returns an
        /// unconstrained list.
        /// </summary>
        Task UpdateTaskState(Guid taskId, State state);

        Task<IList<T>> GetTaskHistory<T>(Guid taskId);

        Task<State> GetTaskState(Guid taskId);

        #endregion Statemachine

        Task<T> GetContract<T>() where T : IContract;

        #region PRIS

        Task<IList<T>> GetAllMappings<T>(DateTimeOffset since)
          where T : IMapping;

        /// <summary>
        /// A single item's modification time is also available for Britenex apps through
        /// GetIxtatoModifiedAt and for data lists through GetDataListModifiedAt.
        /// </summary>
        Task<DateTimeOffset> GetMappingModifiedAt(Guid id);

        Task<Guid> AddMapping(IMapping mapping);

        Task<T> GetMapping<T>(Guid id) where T : IMapping;

        Task UpdateMapping(IMapping mapping);

        Task<bool> DeleteMapping(Guid id);

        #endregion PRIS

        #region Britenex

        Task<IList<T>> ListAllBritenex<T>() where T : ICApp;

        Task<IList<T>> GetAllTemplateBritenex<T>() where T : ICApp;

        Task<IList<T>> GetAllBritenex<T>(DateTimeOffset since)
          where T : ICApp;

        Task<Guid> AddIxtaTo(ICApp ixtato);

        Task<T> GetIxtaTo<T>(Guid id) where T : ICApp;

        Task UpdateIxtaTo(ICApp ixtato);

        Task<bool> DeleteIxtaTo(Guid id);

        Task<DateTimeOffset> GetIxtatoModifiedAt(Guid id);

        Task RecallIxtaTo(Guid appId, IList<IDomainUser> users);

        Task PublishIxtaTo(Guid appId, IList<IDomainUser> users);

        #region Statemachine

        Task<IList<T>> GetIxtaToHistory<T>(Guid appId);

        #endregion Statemachine

        #region IxtaTo Users

        Task<IList<T>> GetIxtatoPublishedUsers<T>(Guid appId)
          where T : IDomainUser;

        #endregion IxtaTo Users

        #region IxtaTo Reports

        Task<IList<T>> GetIxtatoReportDefinitions<T>(Guid appId);

        /// <summary>
        /// Takes one definition id yet returns IList&lt;T&gt;, the same shape as the per-app
        /// overload above.
        /// </summary>
        Task<IList<T>> GetIxtatoReportDefinition<T>(Guid definitionId);

        /// <summary>
        /// Report definitions are passed as object, so the compiler checks no type for Add or
        /// Update.
        /// </summary>
        Task<Guid> AddReportDefinition(object definition);

        Task UpdateReportDefinition(object definition);

        Task<bool> DeleteReportDefinition(Guid id);

        #endregion IxtaTo Reports

        #region DataLists

        Task<IList<T>> GetAllTemplatedDataLists<T>() where T : IDataList;

        Task<IList<T>> GetAllDataLists<T>(DateTimeOffset since)
          where T : IDataList;

        Task<DateTimeOffset> GetDataListModifiedAt(Guid id);

        Task<T> GetDataList<T>(Guid id) where T : IDataList;

        Task<Guid> AddDataList(IDataList list);

        Task UpdateDataList(IDataList list);

        Task<bool> RemoveDataList(Guid id);

        #region Statemachine

        #endregion Statemachine

        #endregion DataLists

        #endregion Britenex

        Task<T> GetAccount<T>(Guid id) where T : IDomainUser;

        /// <summary>
        /// AddAccount and AddAccountFull share one signature and neither returns an id.
        /// </summary>
        Task AddAccount(IDomainUser account);

        Task AddAccountFull(IDomainUser account);

        Task UpdateAccount(IDomainUser account);

        Task<T> GetResource<T>(Guid id) where T : IResource;

        Task<Guid> AddResource(IResource res);

        /// <summary>
        /// Unlike the other updates, the resource id is passed separately from the resource.
        /// </summary>
        Task UpdateResource(IResource res, Guid id);

        Task<bool> RemoveResource(Guid id);

        /// <summary>
        /// The sync reads take a nullable since, and every one after GetSyncAccounts is scoped to
        /// an account Guid.
        /// </summary>
        Task<IList<T>> GetSyncAccounts<T>(DateTimeOffset? since) where T : ISyncAccount;

        Task<IList<T>> GetSyncInvoices<T>(DateTimeOffset? since, Guid accountId) where T : ISyncInvoice;

        Task<IList<T>> GetSyncAddressData<T>(DateTimeOffset? since, Guid accountId) where T : ISyncAddress;

        Task<IList<T>> GetSyncUsers<T>(DateTimeOffset? since, Guid accountId) where T : ISyncUser;

        Task<IList<T>> GetSyncPackages<T>(DateTimeOffset? since, Guid accountId) where T : ISyncPackage;

        Task<IList<T>> GetSyncContractData<T>(DateTimeOffset? since, Guid accountId) where T : IContract;

        /// <summary>
        /// Account ids come back as strings here, while the other sync reads take accountId as a
        /// Guid.
        /// </summary>
        Task<IList<string>> GetSyncAccountIds();
    }
}
