/*
 * Declares iTask, the set of variable, accessory, construction, validation and execution calls a
 * workflow task exposes.
 */
using System;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Database;

namespace daltaRa.Tasks.Common
{
	public class Task_Interface
	{
		public interface iTask
		{
			void LoadVariables();
			void AdjustVariables();
			void LoadAccessory();

			Object Construct(string type, Object index);
			TaskCompletion ExecuteValidation();
			TaskCompletion Execute();
		};
	}
}
