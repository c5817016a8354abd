/*
 * Defines two static lookup tables of parent-to-child dependencies, one for settings keyed by
 * setting name and one for permissions keyed by EnumPermission member names. Each parent maps to a
 * ChildSettings whose YES and NO dictionaries give, per child name, a ChildSettingValueEffectType
 * of TO_YES, TO_NO or DONOT_CHANGE plus a Locked flag. Both tables are built once, when the class
 * is first used, and the class holds no other state. Children can themselves be parents, so the
 * data forms chains, such as Archive to Restore to Backup to Export_Records under YES.
 */
using System.Collections.Generic;

namespace daltaRa.Common.SettingsDependencies
{
    /// <summary>
    /// Collection initializers call Add, so a repeated key inside any one dictionary literal throws
    /// ArgumentException during type initialization, which surfaces as TypeInitializationException
    /// on first access to either table. Permission keys come from EnumPermission.ToString(), so
    /// renaming an enum member changes its key, and lookups use the default case-sensitive string
    /// comparer. In the permission table every YES child is TO_YES with Locked true and every NO
    /// child is DONOT_CHANGE with Locked false. Open_Workflow is the exception: its YES children
    /// are DONOT_CHANGE and all its NO children are TO_NO and locked.
    /// </summary>
    public class Dependencies
    {
        /// <summary>
        /// Four setting keys are parents here. Under YES, 21_CFR_Part_11_Features sets
        /// User_Accounts_Access_Levels, Electronic_Signatures and Qualification_Checks TO_YES,
        /// locked, and lists itself as DONOT_CHANGE; under NO it sets only Electronic_Signatures
        /// TO_NO, locked. The NO tables of the other three parents each set 21_CFR_Part_11_Features
        /// TO_NO, unlocked. Electronic_Signatures NO also sets Qualification_Checks TO_NO, locked.
        /// User_Accounts_Access_Levels NO sets Electronic_Signatures TO_NO and keeps
        /// First_Admin_Temporary_Password and Max_User_Login_Attempts as DONOT_CHANGE but locked.
        /// Qualification_Checks NO does the same for IQ_Confirm_Check, OQ_Confirm_Check and
        /// PQ_Confirm_Check.
        /// </summary>
        public static readonly Dictionary<string, ChildSettings> SettingsWithChildSettings = new Dictionary<string, ChildSettings>()
        {
            { "21_CFR_Part_11_Features",
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    { { "21_CFR_Part_11_Features", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                      { "User_Accounts_Access_Levels", new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                      { "Electronic_Signatures", new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                      { "Qualification_Checks", new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },
                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    { { "21_CFR_Part_11_Features", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                      { "User_Accounts_Access_Levels", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                      { "Electronic_Signatures", new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) },
                      { "Qualification_Checks", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { "User_Accounts_Access_Levels",
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    { { "First_Admin_Temporary_Password", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                      { "Max_User_Login_Attempts", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                      { "Electronic_Signatures", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    },
                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    { { "21_CFR_Part_11_Features", new ChildSettingValue(ChildSettingValueEffectType.TO_NO, false) },
                      { "First_Admin_Temporary_Password", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, true) },
                      { "Max_User_Login_Attempts", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, true) },
                      { "Electronic_Signatures", new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) }
                    }
                }
            },

            { "Electronic_Signatures",
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    { { "Qualification_Checks", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    },
                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    { { "21_CFR_Part_11_Features", new ChildSettingValue(ChildSettingValueEffectType.TO_NO, false) },
                      { "Qualification_Checks", new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) }
                    }
                }
            },

            { "Qualification_Checks",
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    { { "IQ_Confirm_Check", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                      { "OQ_Confirm_Check", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                      { "PQ_Confirm_Check", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    },
                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    { { "21_CFR_Part_11_Features", new ChildSettingValue(ChildSettingValueEffectType.TO_NO, false) },
                      { "IQ_Confirm_Check", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, true) },
                      { "OQ_Confirm_Check", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, true) },
                      { "PQ_Confirm_Check", new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, true) }
                    }
                }
            }
        };

        //      KEY - PARENT PERMISSION
        public static readonly Dictionary<string, ChildSettings> PermissionsWithChildPermissions = new Dictionary<string, ChildSettings>()
        {
            { EnumPermission.Confirm_System_Qualification.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    { { EnumPermission.Edit_Advanced_Settings.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                        { EnumPermission.View_Qualification_History.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    { { EnumPermission.Edit_Advanced_Settings.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.View_Qualification_History.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Edit_Advanced_Settings.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_Settings.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_Settings.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Import_Workflow.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Export_Workflow.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.View_WF_Signatures.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Create_Workflow.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                        { EnumPermission.Edit_WF_Tasks.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                        { EnumPermission.Edit_WF_TaskVars.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                        { EnumPermission.Edit_WF_DeckGroups.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                        { EnumPermission.Edit_WF_DeckObjects.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                        { EnumPermission.Save_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Open_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Edit_WF_Tasks.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Edit_WF_TaskVars.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Edit_WF_DeckGroups.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Edit_WF_DeckObjects.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Open_Workflow.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_WF_Tasks.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Edit_WF_TaskVars.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Edit_WF_DeckGroups.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Edit_WF_DeckObjects.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Save_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_WF_Tasks.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) },
                        { EnumPermission.Edit_WF_TaskVars.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) },
                        { EnumPermission.Edit_WF_DeckGroups.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) },
                        { EnumPermission.Edit_WF_DeckObjects.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) },
                        { EnumPermission.Save_Workflow.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_NO, true) }
                    }
                }
            },

            { EnumPermission.Edit_WF_DeckGroups.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_WF_DeckObjects.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_WF_DeckObjects.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Edit_WF_Tasks.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_WF_TaskVars.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Edit_WF_TaskVars.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Sign_WF_Reports.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.View_WF_Reports.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.View_WF_Reports.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Export_WF_Reports.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.View_WF_Reports.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.View_WF_Reports.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Export_AuditTrail.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.View_AuditTrail.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.View_AuditTrail.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Install_Targeted_Updates.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Backup.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Backup.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Restore.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Backup.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Backup.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Archive.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Backup.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) },
                        { EnumPermission.Restore.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Backup.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) },
                        { EnumPermission.Restore.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            },

            { EnumPermission.Backup.ToString(),
                new ChildSettings()
                {
                    ChildSettingValueWhenYES = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Export_Records.ToString(), new ChildSettingValue(ChildSettingValueEffectType.TO_YES, true) }
                    },

                    ChildSettingValueWhenNO = new Dictionary<string, ChildSettingValue>()
                    {
                        { EnumPermission.Export_Records.ToString(), new ChildSettingValue(ChildSettingValueEffectType.DONOT_CHANGE, false) }
                    }
                }
            }
        };
    }
}
