namespace PrintConductor {
/// <summary>
/// This is the only member, and its value is 0, so a default-initialized field of this enum already
/// holds it.
/// </summary>
public enum AdditionalItemsOnCommonTab : int {
        PrintTheFileList_N_times = 0,
    }
}
