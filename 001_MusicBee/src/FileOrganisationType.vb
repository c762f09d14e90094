''' <summary>
''' What a file organiser run was started for: the tools menu (Manual), a single file after its tags
''' were edited (SingleFileInteractive), the library's own organise and sweep passes, or podcasts.
''' </summary>
Friend Enum FileOrganisationType
    Manual
    SingleFileInteractive
    LibraryAutoOrganise
    LibraryAutoSweep
    Podcast
End Enum
