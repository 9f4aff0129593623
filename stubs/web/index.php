<?php // Stand-in: skripta servera, setup je preskace.
