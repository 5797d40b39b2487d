"@dc_convert$qp3tdcpa11$i" = dc_convert;
