-- Machine-state script: FiniteStateMachineManager runs it at start-up, then once a second.
nMachineStateTicks = (nMachineStateTicks or 0) + 1
