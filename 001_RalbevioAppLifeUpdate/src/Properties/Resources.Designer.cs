namespace Ralbevio.AppLife.Update.MakeUpdateCmd.Properties
{
    using System.Globalization;
    using System.Resources;

    /// <summary>
    /// The strongly typed strings of Resources.resx.
    /// </summary>
    internal static class Resources
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager => resourceMan ??= new ResourceManager("Ralbevio.AppLife.Update.MakeUpdateCmd.Properties.Resources", typeof(Resources).Assembly);

        internal static CultureInfo Culture { get; set; }

        internal static string ActionReplacementError_Header => ResourceManager.GetString("ActionReplacementError_Header", Culture);

        internal static string Arg_ActionBaseDirectory => ResourceManager.GetString("Arg_ActionBaseDirectory", Culture);

        internal static string Arg_Availability => ResourceManager.GetString("Arg_Availability", Culture);

        internal static string Arg_CustomData => ResourceManager.GetString("Arg_CustomData", Culture);

        internal static string Arg_ShowHelp => ResourceManager.GetString("Arg_ShowHelp", Culture);

        internal static string Arg_ShowHelp2 => ResourceManager.GetString("Arg_ShowHelp2", Culture);

        internal static string Arg_Silent => ResourceManager.GetString("Arg_Silent", Culture);

        internal static string Arg_Summary => ResourceManager.GetString("Arg_Summary", Culture);

        internal static string Arg_Targets => ResourceManager.GetString("Arg_Targets", Culture);

        internal static string ArgumentException_CannotLoadCustomData => ResourceManager.GetString("ArgumentException_CannotLoadCustomData", Culture);

        internal static string ArgumentException_CannotLoadProject => ResourceManager.GetString("ArgumentException_CannotLoadProject", Culture);

        internal static string ArgumentException_CannotLoadRichSummary => ResourceManager.GetString("ArgumentException_CannotLoadRichSummary", Culture);

        internal static string ArgumentException_CannotLoadSummary => ResourceManager.GetString("ArgumentException_CannotLoadSummary", Culture);

        internal static string ArgumentException_CannotLoadTranslatedSummary => ResourceManager.GetString("ArgumentException_CannotLoadTranslatedSummary", Culture);

        internal static string ArgumentException_CannotSpecifyVersionForLinkedProject => ResourceManager.GetString("ArgumentException_CannotSpecifyVersionForLinkedProject", Culture);

        internal static string ArgumentException_InvalidArgument => ResourceManager.GetString("ArgumentException_InvalidArgument", Culture);

        internal static string ArgumentException_InvalidAvailability => ResourceManager.GetString("ArgumentException_InvalidAvailability", Culture);

        internal static string ArgumentException_InvalidForceElevation => ResourceManager.GetString("ArgumentException_InvalidForceElevation", Culture);

        internal static string ArgumentException_InvalidRichSummaryForPlainProject => ResourceManager.GetString("ArgumentException_InvalidRichSummaryForPlainProject", Culture);

        internal static string ArgumentException_InvalidTargetVersion => ResourceManager.GetString("ArgumentException_InvalidTargetVersion", Culture);

        internal static string ArgumentException_InvalidUpdateVersion => ResourceManager.GetString("ArgumentException_InvalidUpdateVersion", Culture);

        internal static string ArgumentException_ProjectVersionRequiredWhenDirect => ResourceManager.GetString("ArgumentException_ProjectVersionRequiredWhenDirect", Culture);

        internal static string ArgumentException_PublishArgumentsRequired => ResourceManager.GetString("ArgumentException_PublishArgumentsRequired", Culture);

        internal static string ArgumentException_TargetMustAppearAlone => ResourceManager.GetString("ArgumentException_TargetMustAppearAlone", Culture);

        internal static string Availability_Limited => ResourceManager.GetString("Availability_Limited", Culture);

        internal static string Availability_Normal => ResourceManager.GetString("Availability_Normal", Culture);

        internal static string Availability_Normal_Output => ResourceManager.GetString("Availability_Normal_Output", Culture);

        internal static string Availability_Test => ResourceManager.GetString("Availability_Test", Culture);

        internal static string Availability_Test_Output => ResourceManager.GetString("Availability_Test_Output", Culture);

        internal static string CustomActionsFolder => ResourceManager.GetString("CustomActionsFolder", Culture);

        internal static string Error => ResourceManager.GetString("Error", Culture);

        internal static string ForceElevation_NoElevation => ResourceManager.GetString("ForceElevation_NoElevation", Culture);

        internal static string ForceElevation_Service => ResourceManager.GetString("ForceElevation_Service", Culture);

        internal static string ForceElevation_Uac => ResourceManager.GetString("ForceElevation_Uac", Culture);

        internal static string ForceElevationLog_None => ResourceManager.GetString("ForceElevationLog_None", Culture);

        internal static string ForceElevationLog_Service => ResourceManager.GetString("ForceElevationLog_Service", Culture);

        internal static string ForceElevationLog_Uac => ResourceManager.GetString("ForceElevationLog_Uac", Culture);

        internal static string Log_Error => ResourceManager.GetString("Log_Error", Culture);

        internal static string Log_ErrorFormat => ResourceManager.GetString("Log_ErrorFormat", Culture);

        internal static string OperationCanceledByUser => ResourceManager.GetString("OperationCanceledByUser", Culture);

        internal static string Output_First => ResourceManager.GetString("Output_First", Culture);

        internal static string Output_Help => ResourceManager.GetString("Output_Help", Culture);

        internal static string Output_ProjectHasDirectVersion => ResourceManager.GetString("Output_ProjectHasDirectVersion", Culture);

        internal static string Output_ProjectHasLinkedVersion => ResourceManager.GetString("Output_ProjectHasLinkedVersion", Culture);

        internal static string SetProperty_ActionBaseDirectory => ResourceManager.GetString("SetProperty_ActionBaseDirectory", Culture);

        internal static string SetProperty_Availability => ResourceManager.GetString("SetProperty_Availability", Culture);

        internal static string SetProperty_CustomData => ResourceManager.GetString("SetProperty_CustomData", Culture);

        internal static string SetProperty_LastPublishedUpdateTarget => ResourceManager.GetString("SetProperty_LastPublishedUpdateTarget", Culture);

        internal static string SetProperty_RichSummaryText => ResourceManager.GetString("SetProperty_RichSummaryText", Culture);

        internal static string SetProperty_SummaryText => ResourceManager.GetString("SetProperty_SummaryText", Culture);

        internal static string SetProperty_Target => ResourceManager.GetString("SetProperty_Target", Culture);

        internal static string SetProperty_Targets => ResourceManager.GetString("SetProperty_Targets", Culture);

        internal static string SetProperty_TranslatedRichSummaryText => ResourceManager.GetString("SetProperty_TranslatedRichSummaryText", Culture);

        internal static string SetProperty_TranslatedSummaryText => ResourceManager.GetString("SetProperty_TranslatedSummaryText", Culture);

        internal static string SetProperty_Version => ResourceManager.GetString("SetProperty_Version", Culture);

        internal static string Target_All => ResourceManager.GetString("Target_All", Culture);

        internal static string Target_Last => ResourceManager.GetString("Target_Last", Culture);
    }
}
