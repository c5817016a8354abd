/*
 * Repairs rack and deck-group settings in a workflow file by treating it as plain text rather than
 * parsed XML. Each line inside the "  <Racks>" section is split on spaces into attribute tokens,
 * checked, and rebuilt with a four-space indent when it changes. UpdateWorkflow reads the file
 * once into a line array that four passes share and mutate in turn. A pass returns true when it
 * changed a line, and the array is then written back, so the file can be rewritten up to four
 * times. Values that cannot be matched to the caller's '~'-separated class entries are reset to
 * -1, the marker every pass treats as unset.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using daltaRa.Common;

namespace daltaRa.BusinessLayer.Import
{
    public static class WorkflowUpdates
    {
        /// <summary>
        /// Each heightAndVolumes entry is split on '~' into at least three fields: [0] is searched
        /// for the rack class ID, [1] holds a height, and [2] holds either a single volume or a
        /// list of volume:height pairs. Exceptions thrown while a pass parses values are not caught
        /// here; only the write step swallows its own failures.
        /// </summary>
        public static void UpdateWorkflow(string workflowFilePath, List<string> heightAndVolumes)
        {
            FileInfo fI = new FileInfo(workflowFilePath);

            // A missing file is left alone, and no pass runs.
            if (!fI.Exists)
            {
                return;
            }

            string[] lines = File.ReadAllLines(workflowFilePath);

            // This pass must run first. The later passes look up the positions of the ObjHeight
            // and SetVolume tokens and index with them, so a rack line lacking either attribute
            // would leave its index at -1.
            if (AddMissingAttributes(lines))
            {
                UpdateWorkflow(workflowFilePath, lines);
            }
            
            // Each pass parses the array as the previous pass left it, so a value corrected here
            // is the value the next pass checks.
            if (CorrectRackFields(lines, heightAndVolumes))
            {
                UpdateWorkflow(workflowFilePath, lines);
            }

            if (FixObjectHeightCausedByRackClassUpdateToObjectHeight(lines, heightAndVolumes))
            {
                UpdateWorkflow(workflowFilePath, lines);
            }

            // Runs last, after heights and volumes are settled. It is the only pass that also
            // edits the DeckGroups section.
            if (Update_Old_SPEed_Rack_To_New_SPEmx_SPEed_Rack(lines))
            {
                UpdateWorkflow(workflowFilePath, lines);
            }
        }

        /// <summary>
        /// Rewrites every rack line that has a token containing "0051" so that the token becomes
        /// ClassID="0052", and records the slot number read from the token right after it. It then
        /// adjusts the deck groups that sit on those slots. Returns true only when at least one
        /// rack line was rewritten.
        /// </summary>
        private static bool Update_Old_SPEed_Rack_To_New_SPEmx_SPEed_Rack(string[] lines)
        {
            bool foundTheRacksSection = false;
            bool foundOldSPEedRack = false;
            // Set to the index of the "  </Racks>" line; the DeckGroups search begins there, so
            // that section must follow the racks.
            int locationToStartGroupCheck = 0;
            // Slot numbers of the rewritten racks, used later to pick which deck groups to adjust.
            List<int> slotNumbersOfUpdatedRacks = new List<int>();
            for(int ctr = 0; ctr < lines.Length; ctr++)
            {
                if (lines[ctr].StartsWith("  <Racks>"))
                {
                    // Step past the opening tag. The inner loop ends only at the closing tag, so a
                    // "  </Racks>" line must follow.
                    ctr++;
                    while (true)
                    {
                        if (lines[ctr].StartsWith("  </Racks>"))
                        {
                            foundTheRacksSection = true;
                            break;
                        }

                        //get the attributes
                        string[] lineElements = lines[ctr].TrimStart(' ').Split(' ');
                        int elemCount = lineElements.Count();

                        //for the OLD_SPEED_RACK_CLASSID
                        for (int elemCtr = 0; elemCtr < elemCount; elemCtr++)
                        {
                            // Any token containing the text counts, not only the ClassID
                            // attribute, and only the first match on a line is changed.
                            if (lineElements[elemCtr].Contains("0051"))
                            {
                                lineElements[elemCtr] = "ClassID=\"0052\"";
                                // The slot comes from the next token with its quotes removed, e.g.
                                // X="3" gives 3. The attribute order on the line therefore
                                // matters, and a non-numeric value throws.
                                slotNumbersOfUpdatedRacks.Add(Convert.ToInt32(lineElements[elemCtr + 1].Split('=')[1].Replace("\"", "")));
                                // The line is rebuilt from tokens 1 through elemCount-2, so
                                // "<Rack" and the old closing token are dropped and " />" is added
                                // back.
                                lines[ctr] = "    <Rack";
                                for (int e = 1; e < elemCount - 1; e++)
                                {
                                    lines[ctr] += " " + lineElements[e];
                                }

                                lines[ctr] += " />";
                                foundOldSPEedRack = true; 
                                break;
                            }
                        }
                        
                        ctr++;
                    }

                    if (foundTheRacksSection)
                    {
                        // Only the first Racks section is processed; the outer scan stops here.
                        locationToStartGroupCheck = ctr;
                        break;
                    }
                }
            }

            // No rack was changed, so no deck group can sit on a changed slot and the DeckGroups
            // section is not read.
            if (!foundOldSPEedRack)
            {
                return false;
            }

            // The flag is reused here to mark that the "  </DeckGroups>" line was reached.
            foundTheRacksSection = false;
           
            for(int ctr = locationToStartGroupCheck; ctr < lines.Length; ctr++)
            {
                if (lines[ctr].StartsWith("  <DeckGroups>"))
                {
                    ctr++;
                    while (true)
                    {
                        if (lines[ctr].StartsWith("  </DeckGroups>"))
                        {
                            foundTheRacksSection = true;
                            break;
                        }

                        // Lines in the section that are not DeckGroup elements are skipped without
                        // parsing.
                        if (!lines[ctr].Contains("    <DeckGroup "))
                        {
                            ctr++;
                            continue; 
                        }

                        // Deck-group attributes are read by fixed position: token 2 is tested for
                        // "SPEED", token 5 holds the slot, tokens 3 and 4 hold the start and end
                        // positions, and token 9 holds the object count.
                        string[] groupElements = lines[ctr].TrimStart(' ').Split(' ');
                        int elemCount = groupElements.Count();

                        bool groupUsesFixedRack = false;

                        bool fixedGrp = false;
                        if (groupElements[2].Contains("SPEED"))
                        {
                            for (int slotsToFix = 0; slotsToFix < slotNumbersOfUpdatedRacks.Count; slotsToFix++)
                            {
                                // A group is adjusted only when its slot matches one of the
                                // recorded slots.
                                if (Convert.ToInt32(groupElements[5].Split('=')[1].Replace("\"", "")) ==  slotNumbersOfUpdatedRacks[slotsToFix])
                                {
                                    groupUsesFixedRack = true;
                                    break;
                                }
                            }
                            
                            if (groupUsesFixedRack)
                            {
                                // A start position whose value begins with 50 is set to 49.
                                if (groupElements[3].Contains("=\"50"))
                                {
                                    groupElements[3] = "StartPos=\"49\"";
                                    fixedGrp = true;
                                }

                                if (groupElements[4].Contains("=\"50"))
                                {
                                    groupElements[4] = "EndPos=\"49\"";
                                    fixedGrp = true;
                                    // When the end position also moves down, the object count
                                    // drops by one and is clamped to at least 1, e.g. ObjCount="4"
                                    // becomes 3 while "1" stays 1.
                                    int objCount = Convert.ToInt32(groupElements[9].Split('=')[1].Replace("\"", "")) - 1;
                                    if (objCount < 1)
                                    {
                                        objCount = 1;
                                    }
                                    groupElements[9] = "ObjCount=\"" + objCount + "\"";
                                }

                                // The group line is rewritten only when a position changed; other
                                // matching groups keep their text as it was.
                                if (fixedGrp)
                                {
                                    // Every token after "<DeckGroup" is kept. The last token gets
                                    // a leading space only when it is exactly "/>"; otherwise it
                                    // is appended directly.
                                    lines[ctr] = "    <DeckGroup";
                                    for (int e = 1; e < elemCount; e++)
                                    {
                                        if (e == elemCount - 1)
                                        {
                                            if (groupElements[e] == "/>")
                                            {
                                                lines[ctr] += " " + groupElements[e];
                                            }
                                            else
                                            {
                                                lines[ctr] += groupElements[e];
                                            }
                                        }
                                        else
                                        {
                                            lines[ctr] += " " + groupElements[e];
                                        }
                                    }
                                }
                            }
                        }

                        ctr++;
                    }

                    if (foundTheRacksSection)
                    {
                        break;
                    }
                }
            }

            return foundOldSPEedRack;
        }

        /// <summary>
        /// Checks each rack's ObjHeight against its SetVolume using the class entries. For entries
        /// whose field [2] lists several volume:height pairs, a height that does not fit the chosen
        /// volume is replaced, or both values are reset to -1. For single-value entries, the height
        /// becomes field [1] when that is positive and differs. Returns true when any rack line was
        /// rewritten.
        /// </summary>
        private static bool FixObjectHeightCausedByRackClassUpdateToObjectHeight(string[] lines, List<string> rackClassAndObjHeight)
        {
            char DELIMITER = '~';
            bool foundTheRacksSection = false;
            bool updatedRack = false;
            for (int stele0 = 0; stele0 < lines.Length; stele0++)
            {
                if (lines[stele0].StartsWith("  <Racks>"))
                {
                    stele0++;
                    while (true)
                    {
                        if (lines[stele0].StartsWith("  </Racks>"))
                        {
                            foundTheRacksSection = true;
                            break;
                        }

                        //get the attributes
                        string[] lineElements = lines[stele0].Replace("\"", "").TrimStart(' ').Split(' ');
                        //ObjHeight and SetVol
                        float objHeight = -1;
                        // Both values stay at -1 when the attribute is absent. Quotes were
                        // stripped from the tokens above so that the values parse directly.
                        float volEntered = -1;
                        string classID = "";
                        int heightIndx = - 1;
                        int volumeIndx = -1;

                        for (int stele1 = 0; stele1 < lineElements.Length; stele1++)
                        {
                            if (lineElements[stele1].Contains("ObjHeight"))
                            {
                                objHeight = Convert.ToSingle(lineElements[stele1].Split('=')[1]);
                                heightIndx = stele1;
                            }

                            if (lineElements[stele1].Contains("SetVolume"))
                            {
                                volEntered = Convert.ToSingle(lineElements[stele1].Split('=')[1]);
                                volumeIndx = stele1;
                            }

                            if (lineElements[stele1].Contains("ClassID"))
                            {
                                classID = lineElements[stele1].Split('=')[1];
                            }
                        }

                        // A line with no ClassID token is skipped.
                        if (classID.Length > 0)
                        {
                            // Field [0] only has to contain the class ID, so several entries can
                            // match one class. Entries with a pair list do not end the search, so
                            // a later matching entry is applied too; the no-volume and
                            // single-value cases break out.
                            for (int stele1 = 0; stele1 < rackClassAndObjHeight.Count(); stele1++)
                            {
                                if (rackClassAndObjHeight[stele1].Split(DELIMITER)[0].Contains(classID))
                                {
                                    string heightAndVolume = rackClassAndObjHeight[stele1].Split(DELIMITER)[2];
                                    
                                    float offsetVolume = 0;

                                    // A comma marks field [2] as a list of volume:height pairs.
                                    if (heightAndVolume.Contains(","))
                                    {
                                        // With no volume chosen, no height can be derived from the
                                        // list, so the height is reset to -1 and the entry search
                                        // ends.
                                        if(volEntered == -1)
                                        {
                                            if (lineElements[heightIndx] != "ObjHeight=-1")
                                            {
                                                lineElements[heightIndx] = "ObjHeight=-1";
                                                ConstructCorrectedObjHeight(ref lines[stele0], lineElements, lines[2]);
                                                updatedRack = true;
                                            }
                                            break;
                                        }

                                        // A leading [n] gives an offset that is added to every
                                        // listed height, e.g. "[2]1:30,5:45" yields offset 2 and
                                        // the pairs 1:30 and 5:45.
                                        if (heightAndVolume.Contains("]"))
                                        {
                                            //there is an offset
                                            offsetVolume = Convert.ToSingle(heightAndVolume.Split('[')[1].Split(']')[0]);
                                            heightAndVolume = heightAndVolume.Split(']')[1];
                                        }
                                        int numberOfHeightAndVolumePairs = 1;
                                        foreach (char c in heightAndVolume)
                                        {
                                            if (c == ',')
                                            {
                                                numberOfHeightAndVolumePairs++;
                                            }
                                        }
                                        string[] sHV = heightAndVolume.Split(',');
                                        bool updateThisWithCorrectValue = false;
                                        List<string> matchingVolume = new List<string>();
                                        // Collect the pairs whose volume equals the rack's
                                        // SetVolume. A volume of 0 or less matches none of them.
                                        foreach (string s in sHV)
                                        {
                                            float volumeInDBString = Convert.ToSingle(s.Split(':')[0]);
                                            if (volEntered > 0 && volumeInDBString == volEntered)
                                            {
                                                matchingVolume.Add(s);
                                            }

                                        }

                                        if (matchingVolume.Count > 0)
                                        {
                                            // When the same volume is listed more than once, the
                                            // stored height is kept only if Common.Compare.IsSame
                                            // finds it equal to one of those offset heights; the
                                            // values are never rewritten from them.
                                            if (matchingVolume.Count > 1)
                                            {
                                                foreach (string s in matchingVolume)
                                                {
                                                    float actheight = Convert.ToSingle(s.Split(':')[1].Split('|')[0]) + offsetVolume;
                                                    if (actheight > 0 && Common.Compare.IsSame(objHeight, actheight))
                                                    {
                                                        updateThisWithCorrectValue = true;
                                                    }
                                                }

                                            }
                                            else
                                            {
                                                // For a single match, SetVolume 5 with pair 5:45 and
                                                // offset 2 gives 47. A stored height of 47 is kept;
                                                // any other height is replaced by ObjHeight=47.
                                                float actheight = Convert.ToSingle(matchingVolume[0].Split(':')[1].Split('|')[0]) + offsetVolume;
                                                if (actheight > 0 && Common.Compare.IsSame(objHeight, actheight))
                                                {
                                                    updateThisWithCorrectValue = true;
                                                }
                                                else
                                                {
                                                    lineElements[heightIndx] = string.Format("ObjHeight={0}", actheight);
                                                    lineElements[volumeIndx] = string.Format("SetVolume={0}", volEntered);
                                                    ConstructCorrectedObjHeight(ref lines[stele0], lineElements, lines[2]);

                                                    updateThisWithCorrectValue = true;
                                                    updatedRack = true;
                                                }
                                            }

                                        }
                                        else
                                        {
                                            //something has gone wrong - volume entered is not defined in the rack database class
                                            updateThisWithCorrectValue = false;
                                        }

                                        // No acceptable pair was found, so both ObjHeight and
                                        // SetVolume are marked unset with -1.
                                        if (!updateThisWithCorrectValue)
                                        {
                                            lineElements[heightIndx] = "ObjHeight=-1";
                                            lineElements[volumeIndx] = "SetVolume=-1";
                                            ConstructCorrectedObjHeight(ref lines[stele0], lineElements, lines[2]);
                                            updatedRack = true;
                                        }
                                    }
                                    else
                                    {
                                        //either there was no object height for the selected volume or there was no volume
                                        float dBheight = Convert.ToSingle(rackClassAndObjHeight[stele1].Split(DELIMITER)[1]);
                                        // A single-value entry: field [1] is the class height. A
                                        // positive value that differs from the stored height
                                        // replaces it, e.g. a stored 38 with field 40 gives
                                        // ObjHeight=40.
                                        if ((dBheight > 0) && (objHeight != dBheight))
                                        {
                                            lineElements[heightIndx] = "ObjHeight=" + dBheight;
                                            ConstructCorrectedObjHeight(ref lines[stele0], lineElements, lines[2]);
                                            updatedRack = true;
                                        }
                                        break;
                                    }
                                }
                            }
                        }

                        stele0++;
                    }

                    if (foundTheRacksSection)
                    {
                        break;
                    }
                }
            }

            return updatedRack;
        }

        /// <summary>
        /// Rebuilds a rack line from tokens whose quotes were stripped, dropping the first and last
        /// tokens and adding " /&gt;" at the end. Each value is wrapped in quotes, so ObjHeight=47
        /// becomes ObjHeight="47". A quote is inserted after every '=' in a token, so each token
        /// should contain only one.
        /// </summary>
        private static void ConstructCorrectedObjHeight(ref string lineToFix, string[] lineElements, string workflowInfo)
        {
            lineToFix = "    <Rack";
            for (int stele1 = 0; stele1 < lineElements.Length; stele1++)
            {
                if ((stele1 > 0) && (stele1 != lineElements.Length - 1))
                {
                    lineToFix = lineToFix + " " + lineElements[stele1].Replace("=", "=\"") + "\"";
                }
            }

            lineToFix = lineToFix + " />";
        }

        /// <summary>
        /// Brings each rack's ObjHeight and SetVolume into line with the first matching class
        /// entry. For offset entries with several pairs, values that do not match are reset to -1.
        /// For offset entries with one pair and for single-volume entries, the values are
        /// overwritten with the entry's own. Returns true when any rack line was rewritten.
        /// </summary>
        private static bool CorrectRackFields(string[] lines, List<string> heightAndVolume)
        {
            char DELIMITER = '~';
            bool foundTheRacksSection = false; 
            bool updatedRack = false;
            for (int read = 0; read < lines.Length; read++)
            {
                if (lines[read].StartsWith("  <Racks>"))
                {
                    read++;

                    while (true)
                    {
                        if (lines[read].StartsWith("  </Racks>"))
                        {
                            foundTheRacksSection = true;
                            break;
                        }

                        bool changed = false;

                        //get the attributes
                        string[] lineElements = lines[read].Replace("\"", "").TrimStart(' ').Split(' ');

                        //ObjHeight and SetVol
                        float objHeightEntered = 0;
                        // SetVolume is parsed as an integer here, so its value must be a whole
                        // number such as 5 or -1.
                        int volEntered = 0;
                        string classID = "";

                        bool foundOne = false;
                        int heightIndx = -1;
                        int volIndx = -1;

                        for (int stele1 = 0; stele1 < lineElements.Length; stele1++)
                        {
                            if (lineElements[stele1].Contains("ObjHeight"))
                            {
                                objHeightEntered = Convert.ToSingle(lineElements[stele1].Split('=')[1]);
                                heightIndx = stele1;
                            }

                            if (lineElements[stele1].Contains("SetVolume"))
                            {
                                volEntered = Convert.ToInt32(lineElements[stele1].Split('=')[1]);
                                volIndx = stele1;
                            }

                            if (lineElements[stele1].Contains("ClassID"))
                            {
                                classID = lineElements[stele1].Split('=')[1];
                                foundOne = true;
                            }
                        }

                        // Lines without a ClassID token are left unchanged.
                        if (foundOne)
                        {
                            bool foundIt = false;
                            string hightVolumeInfo = "";
                            for (int stele2 = 0; stele2 < heightAndVolume.Count; stele2++)
                            {
                                // Entries containing '<' are skipped, and field [0] must start
                                // with the class ID. An entry with ']' is taken only if it also
                                // contains ':'. An entry without ']' is taken only if field [2]
                                // has no ':'. All other entries are passed over.
                                if (!heightAndVolume[stele2].Contains("<") && heightAndVolume[stele2].StartsWith(classID))
                                {
                                    if (heightAndVolume[stele2].Contains("]"))
                                    {
                                        //specific rack height
                                        if (heightAndVolume[stele2].Contains(":"))
                                        {
                                            foundIt = true;
                                            hightVolumeInfo = heightAndVolume[stele2];
                                            break;
                                        }
                                    }
                                    //only one volume for this tube 
                                    else if (!heightAndVolume[stele2].Split(DELIMITER)[2].Contains(":"))
                                    {
                                        // foundIt stays false to mark a single-volume entry, which
                                        // is handled in the else branch below.
                                        foundIt = false;
                                        hightVolumeInfo = heightAndVolume[stele2];
                                        break;
                                    }

                                }
                            }

                            bool updateHeightFromObjhgt = false;

                            // A length above 1 means that a matching entry was found; otherwise
                            // the line is left alone.
                            if (hightVolumeInfo.Length > 1)
                            {
                                if (foundIt)
                                {
                                    // The offset comes from between '[' and ']', and field [1]
                                    // gives the height used when only one pair exists.
                                    float offsetVolume = Convert.ToSingle(hightVolumeInfo.Split('[')[1].Split(']')[0]);
                                    float offsetHeight = Convert.ToSingle(hightVolumeInfo.Split(DELIMITER)[1]);

                                    int volTemp = 0;
                                    string[] heightVolumeList = hightVolumeInfo.Split(']')[1].Split(',');
                                    bool heightIsGood = false;
                                    bool volIsGood = false;

                                    // Height and volume are checked independently: each passes if
                                    // any pair matches, not necessarily the same pair. After the
                                    // loop, volTemp holds the volume of the last pair.
                                    foreach (string s in heightVolumeList)
                                    {
                                        volTemp = Convert.ToInt32(s.Split(':')[0]);

                                        if (Common.Compare.IsSame(Convert.ToSingle(s.Split(':')[1].Split('|')[0]) + offsetVolume, objHeightEntered))
                                        {
                                            heightIsGood = true;
                                        }

                                        if (volTemp == volEntered)
                                        {
                                            volIsGood = true;
                                        }
                                    }

                                    // A mismatch in either value marks the line for correction.
                                    if (!heightIsGood || !volIsGood)
                                    {
                                        updateHeightFromObjhgt = true;
                                    }

                                    // The comma test runs on the whole entry. With several pairs
                                    // the right value cannot be picked, so mismatched values
                                    // become -1. If either value is already -1, the line is left
                                    // as it is.
                                    if (hightVolumeInfo.Contains(","))
                                    {
                                        //both height and volume cannot be correct
                                        if (updateHeightFromObjhgt)
                                        {
                                            if (lineElements[heightIndx] == "ObjHeight=-1"
                                                || lineElements[volIndx] == "SetVolume=-1")
                                            {
                                                updateHeightFromObjhgt = false;
                                            }
                                            else
                                            {
                                                if (!heightIsGood)
                                                {
                                                    lineElements[heightIndx] = "ObjHeight=-1";
                                                }
                                                if (!volIsGood)
                                                {
                                                    lineElements[volIndx] = "SetVolume=-1";
                                                }
                                            }
                                        }
                                        //all good
                                    }
                                    else
                                    {
                                        // With a single pair, a bad height takes field [1] and a
                                        // bad volume takes the pair's volume.
                                        if (updateHeightFromObjhgt)
                                        {
                                            if (!heightIsGood)
                                               lineElements[heightIndx] = "ObjHeight=" + offsetHeight.ToString();

                                            if (!volIsGood)
                                                lineElements[volIndx] = "SetVolume=" + volTemp.ToString();
                                        }
                                    }
                                }
                                //only one volume for class
                                else
                                {
                                    // A single-volume entry: field [1] is the height and field [2]
                                    // is an integer volume. If either stored value differs, both
                                    // are overwritten; e.g. entry X~40~5 with stored ObjHeight 38
                                    // gives ObjHeight="40" and SetVolume="5".
                                    float objHeightinDB = Convert.ToSingle(hightVolumeInfo.Split(DELIMITER)[1]);
                                    int volumeInDB = Convert.ToInt32(hightVolumeInfo.Split(DELIMITER)[2]);

                                    if (objHeightinDB != objHeightEntered)
                                        updateHeightFromObjhgt = true;
                                    if (volumeInDB != volEntered)
                                        updateHeightFromObjhgt = true;

                                    if (updateHeightFromObjhgt)
                                    {
                                        lineElements[heightIndx] = "ObjHeight=" + objHeightinDB.ToString();
                                        lineElements[volIndx] = "SetVolume=" + volumeInDB.ToString();
                                    }
                                }

                                // The line is rebuilt the same way as in
                                // ConstructCorrectedObjHeight: tokens 1 through the second-to-last
                                // are re-quoted and " />" closes the line.
                                if (updateHeightFromObjhgt)
                                {
                                    lines[read] = "    <Rack";
                                    for (int stele1 = 0; stele1 < lineElements.Length; stele1++)
                                    {
                                        if ((stele1 > 0) && (stele1 != lineElements.Length - 1))
                                        {
                                            lines[read] = lines[read] + " " + lineElements[stele1].Replace("=", "=\"") + "\"";
                                        }
                                    }

                                    lines[read] += " />";
                                    changed = true;
                                }
                            }

                        }

                        // Any single rewritten line makes the pass report a change, which triggers
                        // a file write.
                        if (changed)
                        {
                            updatedRack = true;
                        }

                        read++;
                    }
                }

                // Only the first Racks section is processed.
                if (foundTheRacksSection)
                {
                    break;
                }
            }

            return updatedRack;
        }

        /// <summary>
        /// Appends SetVolume="-1" and/or ObjHeight="-1" to every line in the Racks section that
        /// lacks them, keeping the "/&gt;" at the end. For example, &lt;Rack A="1" /&gt; becomes
        /// &lt;Rack A="1" SetVolume="-1" ObjHeight="-1" /&gt;. Lines that already carry both
        /// attributes are not touched.
        /// </summary>
        private static bool AddMissingAttributes(string[] lines)
        {
            bool foundTheRacksSection = false;
            bool updatedRack = false;
            for (int rLine = 0; rLine < lines.Length; rLine++)
            {
                if (lines[rLine].StartsWith("  <Racks>"))
                {
                    rLine++;
                    while (true)
                    {
                        if (lines[rLine].StartsWith("  </Racks>"))
                        {
                            foundTheRacksSection = true;
                            break;
                        }

                        bool changed = false;

                        // Removing "/>" leaves the space before it, so each appended attribute
                        // ends with its own space before the tag is restored.
                        string tempLine = lines[rLine].Replace("/>", "");

                        // The presence check looks at the raw line text, so the attribute name
                        // appearing anywhere on the line counts as present.
                        if(!lines[rLine].Contains("SetVolume"))
                        {
                            tempLine = tempLine + "SetVolume=\"-1\" ";
                            changed = true;
                        }

                        if (!lines[rLine].Contains("ObjHeight"))
                        {
                            tempLine = tempLine + "ObjHeight=\"-1\" ";
                            changed = true;
                        }

                        if (changed)
                        {
                            updatedRack = true;
                            tempLine += "/>";
                            lines[rLine] = tempLine;
                        }
                        
                        rLine++;
                    }
                }

                if (foundTheRacksSection)
                {
                    break;
                }
            }

            return updatedRack;
        }

        /// <summary>
        /// Writes the lines back through a backup: the file is copied to its path plus "_", the
        /// original is deleted and rewritten, and the backup is removed once the new file exists.
        /// File.Copy does not overwrite, so an existing backup makes it throw and leaves the file
        /// untouched. Every exception is swallowed, and if the write fails after the delete, the
        /// backup remains on disk.
        /// </summary>
        private static void UpdateWorkflow(string workflow, string[] lines)
        {
            try
            {
                File.Copy(workflow, workflow + "_");

                if (File.Exists(workflow + "_"))
                {
                    File.Delete(workflow);
                    File.WriteAllLines(workflow, lines);
                    if (File.Exists(workflow))
                    {
                        File.Delete(workflow + "_");
                    }
                }
            }
            catch
            {
            }
        }
    }
}
