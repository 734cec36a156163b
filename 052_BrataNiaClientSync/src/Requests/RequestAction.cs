namespace BrataNia.Client.Sync.Requests
{
    /// <summary>
    /// Defines the action of the request.
    /// </summary>
    public enum RequestAction
    {
        /// <summary>
        /// No action was set.
        /// </summary>
        UnknownAction,

        /// <summary>
        /// Authenticate the user on the server.
        /// </summary>
        Authenticate,

        /// <summary>
        /// Reconfigure the client agent.
        /// </summary>
        Reconfig,

        /// <summary>
        /// Download a record from the server.
        /// </summary>
        DownloadRecord,

        /// <summary>
        /// Connect to the leap server.
        /// </summary>
        AuthenticatedConnect,

        /// <summary>
        /// Download full update from the server.
        /// </summary>
        FullUpdate,

        /// <summary>
        /// Download file from the server.
        /// </summary>
        DownloadFile,

        /// <summary>
        /// Perform an upload from the client.
        /// </summary>
        UploadFile,

        /// <summary>
        /// Add an entry to a list.
        /// </summary>
        AddToList,

        /// <summary>
        /// Check for new version of NordeDor.
        /// </summary>
        CheckAppVersion,

        /// <summary>
        /// Upload file to the server.
        /// </summary>
        PutFile,

        /// <summary>
        /// Download file from the server.
        /// </summary>
        GetFile,
        /// <summary>
        /// The members below have no summaries. Requests may be stored by their numeric value, so
        /// add new members at the end to keep the existing values unchanged.
        /// </summary>
        GetPrecedentChangeHistory,
        GetCustomPrecedentChangeHistory,
        SaveSearchTermsAcceptance,
        Query,
        RemoveFromList,
        DeleteRecord,
        GetPrecedentChangeHistoryList,
        SubscribeMatter,
        SubscribeCard,
        SubscribePerson,
        UpdateBranchInfo,
        MoveSearchToMatter,
        Mapping,
        GetTimesheetData,
        GetMatterList,
        GetCardList,
        GetPersonList,
        GetCustomPrecedentList,
        /// <summary>
        /// Restart and the pause and resume members control the agent itself rather than data.
        /// </summary>
        Restart,
        GetContentApp,
        PauseMessageProcessing,
        ResumeMessageProcessing,
        GetMatterDocList,
        AppSchemaUpdate,
        GetSuperDiaryAppointmentsAndTasks,
        UpdateNordeDor
    }
}
