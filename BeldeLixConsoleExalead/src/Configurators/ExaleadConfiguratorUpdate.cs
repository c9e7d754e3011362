namespace BeldeLix.Console.Exalead.Configurators
{
	using System;

	public partial class ExaleadConfigurator
	{
		/// <summary>
		/// Configuration of an instance whose software was updated: as the reconfiguration, with
		/// the post-install of the new software before the administrator password is set again.
		/// On failure it stops at the failing step.
		/// </summary>
		public virtual void launchUpdate()
		{
			Func<String>[] steps = { serviceStop, serviceUnregister, updateSerial, serviceConf, postinstall,
									 adminPwd, serviceRestart, majadxinstall, majsolutionpubs };
			String retour = "ok";
			for (_nCurrentStep=0; _nCurrentStep<steps.Length; _nCurrentStep++){
				_lstStepState[_nCurrentStep]="run";
				createProgressFile();
				retour=steps[_nCurrentStep]();
				_lstStepState[_nCurrentStep]=retour;
				createProgressFile();
				// As in launchReConfig, publications are refreshed only after a strict "ok" from
				// the registry update.
				if (retour!="ok" && (retour!="warn" || _nCurrentStep==7)) break;
			}
		}
	}
}
