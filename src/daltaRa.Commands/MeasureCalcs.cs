/*
 * Computes the volume a tube holds below the needle tip for a deck group. It gets the tip-to-base
 * distance from Calculate_NPPositions_APR22 and adds a 1 mm gap. It then converts that height to
 * volume, either from the rack class's per-mm string or as a cylinder of the tube diameter, and
 * rounds the result.
 */
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using System;
using System.Linq;


namespace daltaRa.Commands
{
  public static class MeasureCalcs
  {
    public static float TubeDeadVolume(wfDeckGroup deckGroup, float piercerPos = DontMove.Position, float needleInsert = DontMove.Position, float needleLength = 80f)
    {
      DbRack aRack = DeckData.gWFRacks[deckGroup.StartRack];

      // Racks that are not tubes return 0 at once.
      if (aRack.IsNotType("TUBE")) // Only Tube has Dead Volume
        return 0;

      DbRackClass aRackClass = aRack.RackClass;

      float NeedleToBaseOffset = deckGroup.GetNeedleToBaseOffset(aRackClass);

      float CalcFootToBaseOffset_mm = 2f;
      if (aRackClass.DefaultNeedleOffset > -1)
      {
        CalcFootToBaseOffset_mm = aRackClass.DefaultNeedleOffset;
      }

      // Reuses the group's stored volume when it is set (not -1) and the piercer, needle length,
      // insert and needle-to-base offset all match the values stored on the group.
      if ((deckGroup.TubeDeadVolume != -1) && (piercerPos == deckGroup.currentPiercerPos) && (needleLength == deckGroup.currentNeedleLength) && (needleInsert == deckGroup.currentNeedleInsert) && (deckGroup.currentNeedleToBaseOffset == NeedleToBaseOffset))
        return deckGroup.TubeDeadVolume;

      if (aRack.ObjHeight <= 0)
      {
        // A missing height is replaced by the default and written back to the rack.
        aRack.ObjHeight = aRack.DefaultObjectHeight;
      }

      float ObjHeight;
      // Check for 'validation mode'
      if (AppGlobals.validateVolumes)
      {
        ObjHeight = aRack.DefaultObjectHeight;
      }
      else
      {
        ObjHeight = aRack.ObjHeight;
      }

      float rackHeightOffset = daltaRa.Commands.Accessories.Instance.GetHeightOffsetForRack(aRack);

      float HeightOffset = ToolCommands.Instance.GetVialHeightOffset(Math.Abs(CalcFootToBaseOffset_mm), ObjHeight, aRack.DefaultObjectHeight + rackHeightOffset);

      CommandBase.NPPos pos = ToolCommands.Instance.Calculate_NPPositions_APR22(daltaRa.Common.EnumToolPosition.Deck, deckGroup, aRack, ObjHeight - HeightOffset, piercerPos, needleInsert, needleLength);

      needleInsert = pos.NeedleInsertLengthBelowCap;
      deckGroup.currentNeedleInsert = needleInsert;

      float mm_Tip_t0_Base = 0;
      float OpeningToTubeBaseGap_mm = 1.0F;
      mm_Tip_t0_Base = pos.NeedleTipToTubeBase + OpeningToTubeBaseGap_mm;

      float dVolume = 0;

      if (aRackClass.Tube_ul_Per_mm != "")
      {
        // A string without x is a single factor, e.g. "2.5" at 4 mm gives 10, which is added to
        // Tube_BaseVolume; a string with x is solved as a polynomial at that height.
        float ulPermm = (!aRackClass.Tube_ul_Per_mm.Contains("x")) ? float.Parse(aRackClass.Tube_ul_Per_mm) * mm_Tip_t0_Base : Convert.ToSingle(DbRackClass.SolvePolynomialStringEquation(Convert.ToDouble(mm_Tip_t0_Base), aRackClass.Tube_ul_Per_mm));

        dVolume = aRackClass.Tube_BaseVolume + ulPermm;
      }
      else
      {
        // Cylinder case: diameter 10 and height 5 give π × 5 × 5 × 5 ≈ 392.7, which rounds to 393.
        dVolume = (float)Math.PI * (aRackClass.DefaultObjectDiameter / 2) * (aRackClass.DefaultObjectDiameter / 2) * mm_Tip_t0_Base;
      }

      dVolume = (float)Math.Round((decimal)dVolume, 0);

      return dVolume;
    }
  }
}
