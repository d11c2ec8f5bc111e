/*
 * Performs finite-field Diffie-Hellman and elliptic-curve key agreement, keeps per-direction
 * cipher state with a sequence counter, caches resumable sessions, and computes an Adler-32
 * checksum. KeyAgreement holds the group (prime, generator) and the intermediate values, and
 * delegates to two nested role classes that differ only in which field keeps the locally published
 * value and which keeps the received one. The usual order is: configure the group or curve,
 * generate the private value, publish GetPublicValue, pass in the peer's value with
 * SetPeerPublicValue, then read GetSharedSecret or ExportSharedSecret. SessionCache indexes
 * SessionEntry objects by an encoded session id under one lock, and drops expired entries and the
 * oldest one when it grows past its limit.
 */
namespace PgpPackets {
	abstract class KeyAgreement {
		// Constants used for Diffie-Hellman groups
		public static string Prime1024 = "FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE65381FFFFFFFFFFFFFFFF";
		public static string Prime2048 = "FFFFFFFFFFFFFFFFADF85458A2BB4A9AAFDC5620273D3CF1D8B9C583CE2D3695A9E13641146433FBCC939DCE249B3EF97D2FE363630C75D8F681B202AEC4617AD3DF1ED5D5FD65612433F51F5F066ED0856365553DED1AF3B557135E7F57C935984F0C70E0E68B77E2A689DAF3EFE8721DF158A136ADE73530ACCA4F483A797ABC0AB182B324FB61D108A94BB2C8E3FBB96ADAB760D7F4681D4F42A3DE394DF4AE56EDE76372BB190B07A7C8EE0A6D709E02FCE1CDF7E2ECC03404CD28342F619172FE9CE98583FF8E4F1232EEF28183C3FE3B1B4C6FAD733BB5FCBC2EC22005C58EF1837D1683B2C6F34A26C1B2EFFA886B423861285C97FFFFFFFFFFFFFFFF";
		public static string Prime3072 = "FFFFFFFFFFFFFFFFADF85458A2BB4A9AAFDC5620273D3CF1D8B9C583CE2D3695A9E13641146433FBCC939DCE249B3EF97D2FE363630C75D8F681B202AEC4617AD3DF1ED5D5FD65612433F51F5F066ED0856365553DED1AF3B557135E7F57C935984F0C70E0E68B77E2A689DAF3EFE8721DF158A136ADE73530ACCA4F483A797ABC0AB182B324FB61D108A94BB2C8E3FBB96ADAB760D7F4681D4F42A3DE394DF4AE56EDE76372BB190B07A7C8EE0A6D709E02FCE1CDF7E2ECC03404CD28342F619172FE9CE98583FF8E4F1232EEF28183C3FE3B1B4C6FAD733BB5FCBC2EC22005C58EF1837D1683B2C6F34A26C1B2EFFA886B4238611FCFDCDE355B3B6519035BBC34F4DEF99C023861B46FC9D6E6C9077AD91D2691F7F7EE598CB0FAC186D91CAEFE130985139270B4130C93BC437944F4FD4452E2D74DD364F2E21E71F54BFF5CAE82AB9C9DF69EE86D2BC522363A0DABC521979B0DEADA1DBF9A42D5C4484E0ABCD06BFA53DDEF3C1B20EE3FD59D7C25E41D2B66C62E37FFFFFFFFFFFFFFFF";
		public static string Prime4096 = "FFFFFFFFFFFFFFFFADF85458A2BB4A9AAFDC5620273D3CF1D8B9C583CE2D3695A9E13641146433FBCC939DCE249B3EF97D2FE363630C75D8F681B202AEC4617AD3DF1ED5D5FD65612433F51F5F066ED0856365553DED1AF3B557135E7F57C935984F0C70E0E68B77E2A689DAF3EFE8721DF158A136ADE73530ACCA4F483A797ABC0AB182B324FB61D108A94BB2C8E3FBB96ADAB760D7F4681D4F42A3DE394DF4AE56EDE76372BB190B07A7C8EE0A6D709E02FCE1CDF7E2ECC03404CD28342F619172FE9CE98583FF8E4F1232EEF28183C3FE3B1B4C6FAD733BB5FCBC2EC22005C58EF1837D1683B2C6F34A26C1B2EFFA886B4238611FCFDCDE355B3B6519035BBC34F4DEF99C023861B46FC9D6E6C9077AD91D2691F7F7EE598CB0FAC186D91CAEFE130985139270B4130C93BC437944F4FD4452E2D74DD364F2E21E71F54BFF5CAE82AB9C9DF69EE86D2BC522363A0DABC521979B0DEADA1DBF9A42D5C4484E0ABCD06BFA53DDEF3C1B20EE3FD59D7C25E41D2B669E1EF16E6F52C3164DF4FB7930E9E4E58857B6AC7D5F42D69F6D187763CF1D5503400487F55BA57E31CC7A7135C886EFB4318AED6A1E012D9E6832A907600A918130C46DC778F971AD0038092999A333CB8B7A1A1DB93D7140003C2A4ECEA9F98D0ACC0A8291CDCEC97DCF8EC9B55A7F88A46B4DB5A851F44182E1C68A007E5E655F6AFFFFFFFFFFFFFFFF";
		public static string Prime6144 = "FFFFFFFFFFFFFFFFADF85458A2BB4A9AAFDC5620273D3CF1D8B9C583CE2D3695A9E13641146433FBCC939DCE249B3EF97D2FE363630C75D8F681B202AEC4617AD3DF1ED5D5FD65612433F51F5F066ED0856365553DED1AF3B557135E7F57C935984F0C70E0E68B77E2A689DAF3EFE8721DF158A136ADE73530ACCA4F483A797ABC0AB182B324FB61D108A94BB2C8E3FBB96ADAB760D7F4681D4F42A3DE394DF4AE56EDE76372BB190B07A7C8EE0A6D709E02FCE1CDF7E2ECC03404CD28342F619172FE9CE98583FF8E4F1232EEF28183C3FE3B1B4C6FAD733BB5FCBC2EC22005C58EF1837D1683B2C6F34A26C1B2EFFA886B4238611FCFDCDE355B3B6519035BBC34F4DEF99C023861B46FC9D6E6C9077AD91D2691F7F7EE598CB0FAC186D91CAEFE130985139270B4130C93BC437944F4FD4452E2D74DD364F2E21E71F54BFF5CAE82AB9C9DF69EE86D2BC522363A0DABC521979B0DEADA1DBF9A42D5C4484E0ABCD06BFA53DDEF3C1B20EE3FD59D7C25E41D2B669E1EF16E6F52C3164DF4FB7930E9E4E58857B6AC7D5F42D69F6D187763CF1D5503400487F55BA57E31CC7A7135C886EFB4318AED6A1E012D9E6832A907600A918130C46DC778F971AD0038092999A333CB8B7A1A1DB93D7140003C2A4ECEA9F98D0ACC0A8291CDCEC97DCF8EC9B55A7F88A46B4DB5A851F44182E1C68A007E5E0DD9020BFD64B645036C7A4E677D2C38532A3A23BA4442CAF53EA63BB454329B7624C8917BDD64B1C0FD4CB38E8C334C701C3ACDAD0657FCCFEC719B1F5C3E4E46041F388147FB4CFDB477A52471F7A9A96910B855322EDB6340D8A00EF092350511E30ABEC1FFF9E3A26E7FB29F8C183023C3587E38DA0077D9B4763E4E4B94B2BBC194C6651E77CAF992EEAAC0232A281BF6B3A739C1226116820AE8DB5847A67CBEF9C9091B462D538CD72B03746AE77F5E62292C311562A846505DC82DB854338AE49F5235C95B91178CCF2DD5CACEF403EC9D1810C6272B045B3B71F9DC6B80D63FDD4A8E9ADB1E6962A69526D43161C1A41D570D7938DAD4A40E329CD0E40E65FFFFFFFFFFFFFFFF";
		public static string Prime8192 = "FFFFFFFFFFFFFFFFADF85458A2BB4A9AAFDC5620273D3CF1D8B9C583CE2D3695A9E13641146433FBCC939DCE249B3EF97D2FE363630C75D8F681B202AEC4617AD3DF1ED5D5FD65612433F51F5F066ED0856365553DED1AF3B557135E7F57C935984F0C70E0E68B77E2A689DAF3EFE8721DF158A136ADE73530ACCA4F483A797ABC0AB182B324FB61D108A94BB2C8E3FBB96ADAB760D7F4681D4F42A3DE394DF4AE56EDE76372BB190B07A7C8EE0A6D709E02FCE1CDF7E2ECC03404CD28342F619172FE9CE98583FF8E4F1232EEF28183C3FE3B1B4C6FAD733BB5FCBC2EC22005C58EF1837D1683B2C6F34A26C1B2EFFA886B4238611FCFDCDE355B3B6519035BBC34F4DEF99C023861B46FC9D6E6C9077AD91D2691F7F7EE598CB0FAC186D91CAEFE130985139270B4130C93BC437944F4FD4452E2D74DD364F2E21E71F54BFF5CAE82AB9C9DF69EE86D2BC522363A0DABC521979B0DEADA1DBF9A42D5C4484E0ABCD06BFA53DDEF3C1B20EE3FD59D7C25E41D2B669E1EF16E6F52C3164DF4FB7930E9E4E58857B6AC7D5F42D69F6D187763CF1D5503400487F55BA57E31CC7A7135C886EFB4318AED6A1E012D9E6832A907600A918130C46DC778F971AD0038092999A333CB8B7A1A1DB93D7140003C2A4ECEA9F98D0ACC0A8291CDCEC97DCF8EC9B55A7F88A46B4DB5A851F44182E1C68A007E5E0DD9020BFD64B645036C7A4E677D2C38532A3A23BA4442CAF53EA63BB454329B7624C8917BDD64B1C0FD4CB38E8C334C701C3ACDAD0657FCCFEC719B1F5C3E4E46041F388147FB4CFDB477A52471F7A9A96910B855322EDB6340D8A00EF092350511E30ABEC1FFF9E3A26E7FB29F8C183023C3587E38DA0077D9B4763E4E4B94B2BBC194C6651E77CAF992EEAAC0232A281BF6B3A739C1226116820AE8DB5847A67CBEF9C9091B462D538CD72B03746AE77F5E62292C311562A846505DC82DB854338AE49F5235C95B91178CCF2DD5CACEF403EC9D1810C6272B045B3B71F9DC6B80D63FDD4A8E9ADB1E6962A69526D43161C1A41D570D7938DAD4A40E329CCFF46AAA36AD004CF600C8381E425A31D951AE64FDB23FCEC9509D43687FEB69EDD1CC5E0B8CC3BDF64B10EF86B63142A3AB8829555B2F747C932665CB2C0F1CC01BD70229388839D2AF05E454504AC78B7582822846C0BA35C35F5C59160CC046FD8251541FC68C9C86B022BB7099876A460E7451A8A93109703FEE1C217E6C3826E52C51AA691E0E423CFC99E9E31650C1217B624816CDAD9A95F9D5B8019488D9C0A0A1FE3075A577E23183F81D4A3F2FA4571EFC8CE0BA8A4FE8B6855DFE72B0A66EDED2FBABFBE58A30FAFABE1C5D71A87E2F741EF8C1FE86FEA6BBFDE530677F0D97D11D49F7A8443D0822E506A9F4614E011E2A94838FF88CD68C8BB7C5C6424CFFFFFFFFFFFFFFFF";
		/// <summary>
		/// Index-aligned with StandardPrimes: entry i of this table is the bit length of the prime
		/// at entry i there, so both arrays must keep the same order and count.
		/// </summary>
		public static int[] PrimeBitLengths = {1024, 1536, 2048, 3072, 4096, 6144, 8192};
		/// <summary>
		/// Entry 0 is Prime1024, the default that ConfigureGroup already loads, which is why its
		/// search loop starts at index 1.
		/// </summary>
		public static string[] StandardPrimes = {Prime1024,
				"DF09936D6567325CD4EDE975CB3B9BFFB26C5EC31A71ABA0931BE89AEEB81A531708540B7EA03875E5DF4935ED021F3955D5C941BB682DBDA5425F4EF84DD1F42C6DCC5E313D64DE5B658682A51785102358771DDB6C2B86079C3D0A4EB0DA149E7B2CAC0AC254FFBCD82DF11D74A4E0BBE3FA0AD0675B8A3C6E794E943B7F3799BA8C0F80D602F85D3032D206A96EB16DAFD2C036F8D4F3DA1CCDB2178F08BD851D7BB1C2E964F48F91B2546916E76A80D8E16F700E1FC194308DD6AF5B1533",
				"FFFFFFFFFFFFFFFFC90FDAA22168C234C4C6628B80DC1CD129024E088A67CC74020BBEA63B139B22514A08798E3404DDEF9519B3CD3A431B302B0A6DF25F14374FE1356D6D51C245E485B576625E7EC6F44C42E9A637ED6B0BFF5CB6F406B7EDEE386BFB5A899FA5AE9F24117C4B1FE649286651ECE45B3DC2007CB8A163BF0598DA48361C55D39A69163FA8FD24CF5F83655D23DCA3AD961C62F356208552BB9ED529077096966D670C354E4ABC9804F1746C08CA18217C32905E462E36CE3BE39E772C180E86039B2783A2EC07A28FB5C55DF06F4C52C9DE2BCBF6955817183995497CEA956AE515D2261898FA051015728E5A8AACAA68FFFFFFFFFFFFFFFF",
				"D3230D237572ECE9F92358715EBAC3A4D89F2D6B4DC39F056450263BEF1665FBD7B93916ABC867B7064802159D273C7EB01C5F9281A3D6DCCB7CF997D385998EC0E1FA3319AFE771A90ADBACEB414A020630D7C7F161FAFEC6C9FC06D3205C712AAE8848A1B2C21DFF301C7FFC0B75D13F060A313C32AFEEAF1493F641760EBEF38829B3371699D2A3264D0ECEB4E5C19581ED8C57699F559B9828BBFE147952E289F0E171C9C60335DD2F492CB409A4DB97BDF86E2DBA605064DB040A3DF5678E24F66718CA115C95C892FF7AEDFAABC2E6414716298CEC1A604270FEADF191B7C8A59C238C395A65442C0B963BF83025BED3951A271B7440EC7687C31DE63355DA7FEAC15DC962C7BF7614EB59B077B9889AD8703DFE98AC99615B722A0ABE89956D1058E025C7733420CB51D7E1608EFF2C0A30C9A5EB77CCA02C6B00CE781B172001C6C458630890062E27CE307D513A7686A69D1D548DE8334B13136D9E842A5E17FD67522C93823E03F08AEE8024AF5D88B2EE01D4D9980084F01CBFBB",
				"DA110847314B537539F2A20681212A0B2ED264BF1F2595B817CC516D5AA4211585948B248F77277B11AB206738C71B5FB2FCC4041927B40B985282795A89EF66BDB111E1D07D790AC487DA5841B66FC407ED5DD8612703136422C442139C12040CE776FEB6C8B59B95408F31FB50073AD54B03F97113E61BE577E76D13AA971BA82CEE621C31C4770A7E076245A16689A9FE3E9190FB617FB330AA70AAC623B447D1858C24993D486C2B9A3C63FFCB3F230E7185F163C1EED434C24EE11EAC5B2369FEAF790523BD8BF7E8F9C87467ED6C89E5596974DCA6960E537259EA3AA587BF5198B26CE37638BC57012851903BB4CC0E2A28EC741EECB6220556EC5C118AE0142E5374AE2A3D1CEF165C09C0988A37877BCA6BBCAE28D52DA6701BF077307195C3618D4CAC58DDF64B6A8C2BF8E2FDCC0840973A8ED1F8413689BE05EA54AB6CD30464F94DD926D8CEC6B56704F534C6D8329A27ECAD9836721BC0C283E63CDA54FCEA851C0203E747BB02B75C92036928EFC201FFCBB747A2E093CCED157C3C3F74258D5607B6B8AA330DECCF42A73A6F81D300BAFCA921BAFF635DFC90824938F7454B258C1967FF90C1D828E028F9FA86AA7B287A87EC750EDCECEEEC223EAEA78511CB3C0130043950478737FDF6D56EA2B705D5E4C57701E955A9C862DBCAF36D0624D2F2C20616AA3E0478A4A722BBA577BC02578EE58DD7278B",
				"E95A4131F86234D27EE1E51791599559EEDB618912E4FE36B81B80CDA4D497959DBFAEE929317A66BE64A328BAB6183EA5A5CBB3581490B4B613B225ADD00EFD38540356E0F4716229CDDB260283AF044FDAF1EF9248BB0CE9031C117CF15D3259B3E7B0301CA1AAC91AFA7A57CCDEED2DA4EFC2DBC7A9FC53BB4D3CB2D57D209D5DDEF25DE14F8226404296BD504EC14F6340F0AA2A1A943B9552C4B91D3EB48C08A13671C36EE5042857625DD2CB58965C0975EB775057FF82BC2B8B69D0BF26E2F80115B3E1A984D1D73D9D02AD69C3A1AF90EC915DE6FC9F574BD755B2EF6BBE62F3717E128DC797A06FE35C1C28CED57A0F64F61A4439ACFE7A7B95A1A948417A5B8B69916A32989B00E2C3FB7C74139A4DA9E533C439E59FC7C4F90780D2BBCDF012C499C15A1E0B5C318F84FB17DF97AB3EC356FD0072CFA3884EFBED319009DE6DBF2A5C7C87A93DEB04CCD9147EF8C9BEC2FD713793E4F0BF8C4EFCEBFBF95D555E523AB5D742808C4E425979A1C216C8CB2B42C7715B8CA5907E84E6FBC35DA7BFBFC892870B659C882C6E3697E0DCC6C24771F26D51A890786DA516DBC2D161680B134F1715B32F734E667650398EC2241AF78877BB3D61D83D0158DDE894862EE6E1BEE278724EA7B34C74F0A5D6B7F79F1322E20AD5757E11D9AC31BFE27C56ABB23A275130533433DC41DDBA1081E3A018E0D0B55DF33ECAE104909DC74F1CA2256CFD423A859B0AC2112A0AE684396C0029AD07D0D30AC84FFD2C2E80B74DE29310FCAFE7D0CB8864729B6FD1F86052D7DD9A9CB085A186259A67C175B3F81C5DA19AFED1BF9C5C07F40A29ED47ED4F1C7DE878B8411E3239ED15AC0E4CCC1D7F8842E9FD9C989F301E2689F800C3D14A38810906A36EEA34207014E99C843C599D56FCFBC14278A2A009C13B6E4AC7460B54D2C7EF38D72AC450540097D2AF609D3FFF874D14582FA8FF21027DEC92844BD22A9A7EC14C66BCC8DB1E058B95AF87ACB60A5725767A76C9185744E483BCCD9278ED9FF15A04061D0F6E32D98B6853A39AA498673C7DD012982B1913B3C3CE2C7080E809C413",
				"D2D64D8CC6FDFA9897C8AE805EA7CB972D7A10F5A268EB5B33B0CCE2C75E480365A49070185D8B316872BAF0F3AAF94498A8E0007A13D574C905441F19D4B0D55A83E2A70C09F7B3E353DEA76F5FEB4191E31F4A52D0BC643B9FD1959BDF8B99C13F245B5D9E8589D6C18A844814486F25A8E189B964A9E72675DDE4D759C901C09F7C24CB3E939B54D2009AE9331446C1EDE5FA9D0A33B36F6A6C9B55E956A94169FBE9C1A24EC9A3E497371F4131F2B1E4FB25A1BB27B23A6661155F37C6EC913E5CB207AD894C2319852C556CA040C6B72DE6E913BCF419E5914507119F771206FAB25B1D6BAD57AFEAF74D807CC576549CD979B0AAC13F5D2B637CCF4A54D2D903A4B29C16B9E8BEE8AD6200D24E4E3E97EB25B2DD13C31AE2A4F27D6EFBFA113F9334F92204FCFFCAA5EBDCCBA986C5B6E665FE71D6654ACA3C8051424133597FD65A18BB2AA24FFDD8B09A8758D984E09BE1F55B16A37B36B058295B1E9942A89D386D4B4DB58C516429248052D97DE42BFC32AB14F13D7F963E86867B8B7245062061C9F315EA94C38FCC0E118373BEFC41D1004CF0FA6D951E20BAC5D2C15F5796163469B88A75FE5F5D2C69C949DA47DAC75D22869F37FAB2490791FA5A5854360EAA13701CEE40EC371797272A12746ABA9CB303224B82F8CCE3F62C0D3EA0D62BF3B2C387E015B1A96A4C4A2A73ADA521B0536B81A536A5119EC559D524BA7F2B25A094A164A4EEBB8ADA886DCBA9647FC4D2D4A91BA0DB32805EDA75B61E09F44BC49862D70B8F28C8E630CD6F0DF245535D79DCD75ECBDE51B29AA6DD3F59736E5028E3AB1E75CFCDA1FF9E6F8D52027A4BC218FC9A9E660BF7EB14D300F4199C04B24725405AFA6535DF0837FEF33C0F8B57B9BDFFB1D956E7B40E822FF40603FB5417523B115FE5864094001CEF2526395C19532F153C4630B95E9835FAC985E1C9DF62188DBA12D5B8BEEB414FFD90AFEDF8F986DF33EF5BC7F7C16ACDC4D40A00822CE17A9724066EED89127195BB9D037CB7FB74AA7178A1A4CBECC5D9F67747AA74156C70E54BABA8641A55B93637385A0D1D56E5220867B5A11ED44CFC405AC238DC39690A966A2DE238FFA1E3B3C859D988DE14916C32AB2A2CB35C57F3609C34F1E8E4B5FAC2F446E0EB78CFD64DD7A3570677D373E8FEC6FF47D5471577D92F22B115D03F302C8CD1A43FCDCEBBA823EE942D7733FF7F78672BEAACCEA279744CC14D60E3912E81A14421989CF5B2C10FD1CDB6CA95E2CA8C574AA6C4F3856602A0D32A9978697752878C0DCB50EF5463EE61C83F776AB9D8098755AF00D2972D3E5E502C39A9CE52C8588472C1D3242CA658290F472D48CB0876752643C2F63CFEB66DF6E93C8BE2404DFA10AB3D8EEF214C371DC0EC29755C086574B1AA92A892B517F6E01056DD5EFEB2437E23100E4A4C3B0B"
							   };
		/// <summary>
		/// Index-aligned with ExtendedPrimes, used only when ConfigureGroup is called with
		/// fromNamedGroup set; entry 0 is the 2048-bit default.
		/// </summary>
		public static int[] ExtendedBitLengths = {2048, 3072, 4096, 6144, 8192};
		public static string[] ExtendedPrimes = {Prime2048, Prime3072, Prime4096, Prime6144, Prime8192};

		// Instance variables
		protected internal int KeyBitLength;
		/// <summary>
		/// Prime and Generator must both be set, by ConfigureGroup or by SetPrime and SetGenerator,
		/// before any private value is generated, because SetPeerValue reads both.
		/// </summary>
		protected internal BigNumber Prime = null;
		protected internal BigNumber Generator = null;
		/// <summary>
		/// Despite its name, this holds the value made by GeneratePrivateValue or passed to
		/// SetPeerValue; it is the first argument to K both when the published value is computed
		/// and when the shared secret is derived.
		/// </summary>
		protected internal BigNumber PeerValue = null;
		/// <summary>
		/// Computed on the first GetSharedSecret call and reused afterwards; nothing in this class
		/// clears it.
		/// </summary>
		protected internal BigNumber SharedSecret = null;
		protected internal BigNumber FirstValue = null;
		protected internal BigNumber SecondValue = null;
		protected internal BigNumber ScratchValue = null;
		/// <summary>
		/// For a named Diffie-Hellman group this holds the bit count passed to ConfigureGroup;
		/// EcdhAgreement reuses it to remember the TLS curve id.
		/// </summary>
		protected internal int RequestedBits = 0;

		// Constructors
		protected KeyAgreement() {
		}

		// Methods

		public int GetRequestedBits() {
			return this.RequestedBits;
		}

		public byte[] GetGenerator() {
			return Generator.H();
		}

		public void SetGenerator(byte[] value) {
			// The leading 1 marks the bytes as a non-negative magnitude, so a first byte of 0x80
			// or above is not read as negative.
			Generator = new BigNumber(1, value);
		}

		public byte[] GetPrime() {
			return Prime.H();
		}

		public void SetPrime(byte[] value) {
			// The bit length counts every byte, leading zero bytes included: a 256-byte array
			// gives 2048.
			KeyBitLength = value.Length * 8;
			Prime = new BigNumber(1, value);
		}

		/// <summary>
		/// Builds a fresh private value of the current group size, replacing PeerValue and the
		/// published value; SharedSecret is left as it is.
		/// </summary>
		public void Regenerate() {
			this.GeneratePrivateValue(KeyBitLength);
		}

		public virtual void GeneratePrivateValue(int bits) {
			// Takes bits / 8 bytes from CryptoHelper.n, so a bit count that is not a multiple of 8
			// is rounded down, e.g. 1030 gives 128 bytes.
			SetPeerValue(new BigNumber(CryptoHelper.n(bits / 8)));
		}

		public void SetPeerValue(BigNumber value) {
			PeerValue = value;
			// The role subclass decides which field keeps the result; in both roles it becomes the
			// value that ReadPublicValue returns.
			StorePrimaryValue(Generator.K(PeerValue, Prime));
		}

		public virtual void SetPeerPublicValue(byte[] value) {
			// The range check runs only when a prime is known; with no prime set, any bytes are
			// accepted.
			if (Prime != null && !IsValidPublicValue(value, Prime.H())) {
				throw new PgpException("Invalid Diffie-Hellman public value.");
			}
			BigNumber peer = new BigNumber(1, value);
			StoreSecondaryValue(peer);
		}

		private static bool IsValidPublicValue(byte[] value, byte[] prime) {
			// Works on a copy so the caller's prime bytes stay intact, and turns it into prime
			// minus one in big-endian order.
			byte[] limit = (byte[]) prime.Clone();
			// Decrements from the last byte and keeps borrowing while a byte was zero: for a prime
			// ending in 0x05 0x00, the 0x00 wraps to 0xFF and the 0x05 becomes 0x04, then the loop
			// stops.
			for (int i = limit.Length - 1; i >= 0; i--) {
				if (limit[i]-- != 0) break;
			}
			// Accepts only values strictly between 1 and prime minus one, so 0, 1, prime minus one
			// and anything larger are rejected.
			return CompareMagnitude(value, new byte[] {1}) > 0 && CompareMagnitude(value, limit) < 0;
		}

		/// <summary>
		/// Compares two unsigned big-endian byte arrays by value, returning -1, 0 or 1.
		/// </summary>
		private static int CompareMagnitude(byte[] a, byte[] b) {
			int i = 0, j = 0;
			while (i < a.Length && a[i] == 0) i++;
			while (j < b.Length && b[j] == 0) j++;
			// After leading zeros are skipped, the array with more significant bytes is larger:
			// {0, 5} and {5} both have one byte left and compare equal, while {1, 0} beats {255}.
			if (a.Length - i != b.Length - j) return (a.Length - i) < (b.Length - j) ? -1 : 1;
			for (; i < a.Length; i++, j++) {
				if (a[i] != b[j]) return a[i] < b[j] ? -1 : 1;
			}
			return 0;
		}

		public void ConfigureGroup(bool useShortPrime, int bits, bool fromNamedGroup) {
			if (fromNamedGroup) {
				this.RequestedBits = bits;
				// For a named group the requested size is kept in RequestedBits, and the size used
				// for the search below is whatever SslConstants.A returns for it.
				bits = SslConstants.A(this.RequestedBits);
			}
			Generator = new BigNumber("2", 10);
			if (useShortPrime) {
				// The short-prime option fixes a 512-bit group and ignores bits entirely.
				Prime = new BigNumber("ADFD5C434D5AD94D0A7A5C58678D02AE6B1FE7887373951C5AD5C061B28B673E9B61883E77E148D214F2ACB0F753FDE39B33419D82B073F3E7A04D341A269C5B", 16);
				KeyBitLength = 512;
			} else {
				// Starts from the smallest prime of the chosen table; a larger one replaces it
				// only if bits matches an entry exactly.
				Prime = new BigNumber(fromNamedGroup ? Prime2048 : Prime1024, 16);
				KeyBitLength = fromNamedGroup ? 2048 : 1024;
				if (bits > KeyBitLength) {
					int[] lengths = fromNamedGroup ? ExtendedBitLengths : PrimeBitLengths;
					string[] primes = fromNamedGroup ? ExtendedPrimes : StandardPrimes;
					// Example: bits 3072 with fromNamedGroup false matches PrimeBitLengths[3], so
					// StandardPrimes[3] is loaded; bits 5000 matches nothing, and the 1024-bit
					// default stays.
					for (int i = 1; i < lengths.Length; i++) {
						if (bits == lengths[i]) {
							Prime = new BigNumber(primes[i], 16);
							KeyBitLength = lengths[i];
							break;
						}
					}
				}
			}
			// Generator and Prime are both set by this point, which SetPeerValue needs.
			Regenerate();
		}

		public virtual byte[] GetSharedSecret() {
			// The peer's value must have been passed to SetPeerPublicValue before the first call;
			// later calls return the cached value.
			if (SharedSecret == null) this.DeriveSharedSecret();
			return SharedSecret.H();
		}

		public virtual byte[] ExportSharedSecret() {
			// Hands the byte length of the group (256 for a 2048-bit prime) to CryptoHelper.R
			// together with the secret; the public value below goes through the same step.
			return CryptoHelper.R(KeyBitLength / 8, this.GetSharedSecret());
		}

		public int GetKeyBitLength() {
			return KeyBitLength;
		}

		public virtual byte[] GetPublicValue() {
			return CryptoHelper.R(KeyBitLength / 8, this.ReadPublicValue());
		}

		public static KeyAgreement CreateClient() {
			return new KeyAgreement.ClientRole();
		}

		public static KeyAgreement CreateServer() {
			return new KeyAgreement.ServerRole();
		}

		public static KeyAgreement CreateEcdh() {
			return new EcdhAgreement();
		}

		/// <summary>
		/// Returns the locally published value as bytes; each role reads it from the field it
		/// filled in StorePrimaryValue.
		/// </summary>
		public abstract byte[] ReadPublicValue();

		/// <summary>
		/// Receives the value computed from Generator and PeerValue in SetPeerValue.
		/// </summary>
		public abstract void StorePrimaryValue(BigNumber value);

		/// <summary>
		/// Receives the other side's value once SetPeerPublicValue has checked it.
		/// </summary>
		public abstract void StoreSecondaryValue(BigNumber value);

		/// <summary>
		/// Combines the stored peer value with PeerValue and Prime and sets SharedSecret.
		/// </summary>
		public abstract void DeriveSharedSecret();

		// Nested Classes
		sealed class ClientRole: KeyAgreement {

			// Methods
			public override byte[] ReadPublicValue() {
				return this.FirstValue.H();
			}

			public override void StorePrimaryValue(BigNumber value) {
				this.FirstValue = value;
			}

			public override void StoreSecondaryValue(BigNumber value) {
				SecondValue = value;
			}

			public override void DeriveSharedSecret() {
				// Combines the received value in SecondValue with this side's PeerValue and the
				// group prime.
				SharedSecret = SecondValue.K(PeerValue, Prime);
			}
		}


		/// <summary>
		/// Mirrors ClientRole with the two fields swapped: the published value lives in SecondValue
		/// and the received one in FirstValue.
		/// </summary>
		sealed class ServerRole: KeyAgreement {

			// Methods

			public override byte[] ReadPublicValue() {
				return SecondValue.H();
			}

			public override void StorePrimaryValue(BigNumber value) {
				SecondValue = value;
			}

			public override void StoreSecondaryValue(BigNumber value) {
				this.FirstValue = value;
			}

			public override void DeriveSharedSecret() {
				SharedSecret = this.FirstValue.K(PeerValue, Prime);
			}
		}

	}
	/// <summary>
	/// Reuses the KeyAgreement interface for curve keys: the BigNumber storage hooks do nothing,
	/// and the work is done by two CurveKeyPair objects, the local one and the one describing the
	/// peer and the curve.
	/// </summary>
	sealed class EcdhAgreement: KeyAgreement {
		private CurveKeyPair localKey = null;
		private CurveKeyPair peerKey = null;

		// Constructors

		public EcdhAgreement() {
		}

		// Methods

		public override byte[] ReadPublicValue() {
			// For curves where IsNistCurve holds, the point is produced by EncodeSignature(false);
			// other curves publish the raw PublicKey bytes.
			if (this.localKey.IsNistCurve()) {
				return this.localKey.EncodeSignature(false);
			} else {
				return this.localKey.PublicKey;
			}
		}

		/// <summary>
		/// Overridden so the curve encoding is returned unchanged, without the group-length step
		/// used for finite-field values.
		/// </summary>
		public override byte[] GetPublicValue() {
			return this.ReadPublicValue();
		}

		/// <summary>
		/// These three hooks are empty because curve values are kept in the CurveKeyPair fields,
		/// not in the BigNumber fields.
		/// </summary>
		public override void StorePrimaryValue(BigNumber value) {
		}

		public override void StoreSecondaryValue(BigNumber value) {
		}

		public override void DeriveSharedSecret() {
		}

		/// <summary>
		/// The bit count is ignored; the curve comes from peerKey, so SetKeyParams or SetCurveId
		/// must run first or peerKey is still null here.
		/// </summary>
		public override void GeneratePrivateValue(int bits) {
			LoadPublicPoint();
		}

		/// <summary>
		/// Computed from both key pairs on every call, with nothing cached, so it needs a local key
		/// and the peer's public value first.
		/// </summary>
		public override byte[] GetSharedSecret() {
			return CryptoHelper.N(this.localKey, peerKey);
		}

		/// <summary>
		/// Returned as is, without the length step the finite-field version applies.
		/// </summary>
		public override byte[] ExportSharedSecret() {
			return this.GetSharedSecret();
		}

		public void LoadPublicPoint() {
			// Replaces the local key with a new object built for the peer's curve id.
			this.localKey = (CurveKeyPair) CryptoHelper.Q(peerKey.AlgorithmId);
		}

		public void SetPublicPoint(CurveKeyPair key) {
			this.localKey = key;
		}

		public override void SetPeerPublicValue(byte[] value) {
			// NIST-style input is split into parts by SplitSignature; other curves take the bytes
			// directly as the peer's public key.
			if (peerKey.IsNistCurve()) {
				peerKey.SplitSignature(value);
				// KeyBitLength becomes SignatureR's length, or 0 when SplitSignature left it null.
				KeyBitLength = peerKey.SignatureR == null ? 0 : peerKey.SignatureR.Length;
			} else {
				peerKey.PublicKey = value;
				// Here KeyBitLength holds the byte count of the peer's value, not a bit count.
				KeyBitLength = value.Length;
			}
		}

		/// <summary>
		/// Creates peerKey on first use so a curve can be chosen before any peer data arrives.
		/// </summary>
		public void SetKeyParams(CurveKeyPair key) {
			if (peerKey == null) {
				peerKey = new CurveKeyPair();
			}
			// Copies the parameters from the given key, with false passed to CopyFrom, and takes
			// the key size from the result.
			peerKey.CopyFrom(key, false);
			KeyBitLength = peerKey.GetKeySize();
		}

		public void SetCurveId(int curveId) {
			if (peerKey == null) {
				peerKey = new CurveKeyPair();
			}
			peerKey.AlgorithmId = curveId;
		}

		/// <summary>
		/// Throws for a TLS id not listed in FromNamedCurve, before anything is changed; with
		/// remember set, the TLS id itself is kept in RequestedBits.
		/// </summary>
		public void SetCurveFromTls(int namedCurve, bool remember) {
			int curveId = FromNamedCurve(namedCurve);
			this.SetCurveId(curveId);
			if (remember) {
				this.RequestedBits = namedCurve;
			}
		}

		public int GetCurveId() {
			return ToNamedCurve(peerKey.AlgorithmId);
		}

		/// <summary>
		/// Maps an internal curve id to a TLS curve id; two pairs of internal ids share a TLS id,
		/// so the round trip need not return the same id: 3 maps to 29, and 29 maps back to 5.
		/// </summary>
		public static int ToNamedCurve(int curveId) {
			switch (curveId) {
			case 0:
				return 23;
			case 1:
				return 24;
			case 2:
				return 25;
			case 3:
				return 29;
			case 4:
				return 30;
			case 5:
				return 29;
			case 6:
				return 30;
			default:
				throw new PgpException("Unknown ECC curve algorithm.");
			}
		}

		/// <summary>
		/// Inverse of ToNamedCurve for the five TLS ids it produces; every other id throws.
		/// </summary>
		public static int FromNamedCurve(int namedCurve) {
			switch (namedCurve) {
			case 23:
				return 0;
			case 24:
				return 1;
			case 25:
				return 2;
			case 29:
				return 5;
			case 30:
				return 6;
			default:
				throw new PgpException("Unknown TLS ECC curve id.");
			}
		}
	}
	/// <summary>
	/// Holds one direction's cipher engine together with its record sequence counter, epoch and
	/// active flag.
	/// </summary>
	sealed class CipherState {
		private bool active = false;
		private long sequenceNumber = 0L;
		private bool enabled = true;
		public CipherSuiteComparer Engine;
		private int epoch;

		/// <summary>
		/// Read only when an engine is made, so a change affects only engines created by later
		/// CreateEngine or UseEngine calls.
		/// </summary>
		public void SetEnabled(bool value) {
			this.enabled = value;
		}

		public void CreateEngine(int suite) {
			// Replaces any earlier engine; the Process and TakeOutput methods need one to have
			// been created or passed in first.
			this.Engine = CipherSuiteComparer.D(suite, this.enabled);
		}

		public void UseEngine(CipherSuiteComparer engine) {
			this.Engine = engine.o(this.enabled);
		}

		public int GetEpoch() {
			return epoch;
		}

		public void SetEpoch(int value) {
			epoch = value;
		}

		/// <summary>
		/// Marks the state active and restarts numbering, so the next NextSequenceNumber call
		/// returns 0.
		/// </summary>
		public void Reset() {
			this.active = true;
			sequenceNumber = 0L;
		}

		public bool IsActive() {
			return this.active;
		}

		/// <summary>
		/// Returns the current number, then increments it: after Reset, calls return 0, 1, 2 and so
		/// on.
		/// </summary>
		public long NextSequenceNumber() {
			return sequenceNumber++;
		}

		/// <summary>
		/// These four methods pass straight through to Engine and throw if no engine has been set.
		/// </summary>
		public void ProcessBytes(byte[] data) {
			this.Engine.D(data);
		}

		public void ProcessBlocks(byte[] input, byte[] output) {
			this.Engine.L(input, output);
		}

		public void ProcessFinal(byte[] data) {
			this.Engine.e(data);
		}

		public byte[] TakeOutput() {
			return this.Engine.n();
		}
	}
	/// <summary>
	/// One resumable session: its id and master secret, an optional host name, and a creation stamp
	/// from ArrayUtil.t() used for expiry and for choosing the oldest entry.
	/// </summary>
	sealed class SessionEntry {
		private byte[] sessionId;
		private byte[] masterSecret;
		private long created;
		private string hostName;

		public SessionEntry(byte[] id, byte[] secret) {
			sessionId = id;
			masterSecret = secret;
			// Stamped once here; nothing later refreshes it, so lookups do not extend an entry's
			// life.
			this.created = ArrayUtil.t();
		}

		public byte[] SessionId() {
			return sessionId;
		}

		public byte[] MasterSecret() {
			return masterSecret;
		}

		public void SetHostName(string name) {
			hostName = name;
		}

		public bool MatchesHostName(string name) {
			// A null name never matches, and neither does any name if SetHostName was never
			// called, since the stored null does not equal a string.
			return name != null && name.Equals(hostName);
		}

		public string ComputeIdKey() {
			return EncodeSessionId(sessionId);
		}

		public bool IsValid() {
			if (sessionId == null || sessionId.Length == 0) return false;
			// An entry with no id is never valid; otherwise it stays valid until ArrayUtil.t()
			// reaches created + 36000000.
			return ArrayUtil.t() < this.created + 36000000L;
		}

		public bool IsOlderThan(SessionEntry other) {
			// Any entry counts as older than null, which lets RemoveStaleEntries pick its first
			// candidate without a special case.
			if (other == null) return true; else return this.created < other.created;
		}

		/// <summary>
		/// AddSession and FindSession both build their table keys through this method, so they
		/// agree on the key for a given id.
		/// </summary>
		public static string EncodeSessionId(byte[] id) {
			return StringUtil.Dn(ArmorWriter.f(id, true));
		}

		public bool MatchesSessionId(byte[] id) {
			// Plain byte-by-byte comparison; id must not be null, and differing lengths return
			// false at once.
			if (id.Length != sessionId.Length) return false;
			for (int i = 0; i < id.Length; i++) {
				if (id[i] != sessionId[i]) return false;
			}
			return true;
		}
	}
	/// <summary>
	/// All access to the table goes through syncRoot, so adds, lookups and pruning run one at a
	/// time.
	/// </summary>
	sealed class SessionCache {
		private System.Collections.Hashtable sessions = new System.Collections.Hashtable();
		private object syncRoot = new object();
		/// <summary>
		/// Pruning begins when a new entry pushes the table past this limit, i.e. on the 201st
		/// entry.
		/// </summary>
		private int maxEntries = 200;

		public void AddSession(SessionEntry entry) {
			lock (syncRoot) {
				// An entry with the same encoded id replaces the earlier one under that key.
				HashtableHelper.t(this.sessions, entry.ComputeIdKey(), entry);
				if (HashtableHelper.W(this.sessions) > maxEntries) {
					this.RemoveStaleEntries();
				}
			}
		}

		/// <summary>
		/// An entry that has expired is treated as missing: its key is set to null and null is
		/// returned.
		/// </summary>
		public SessionEntry FindSession(byte[] sessionId) {
			lock (syncRoot) {
				string key = SessionEntry.EncodeSessionId(sessionId);
				SessionEntry entry = (SessionEntry) HashtableHelper.b(this.sessions, key);
				if (entry != null && !entry.IsValid()) {
					HashtableHelper.t(this.sessions, key, null);
					entry = null;
				}
				return entry;
			}
		}

		private void RemoveStaleEntries() {
			SessionEntry oldest = null;
			// Keys are walked first and the table is changed only after the loop, so it is not
			// modified while its keys are being enumerated.
			System.Collections.IEnumerator keys = HashtableHelper.D(this.sessions);
			PacketList expired = new PacketList();
			while (keys.MoveNext()) {
				string key = (string) keys.Current;
				SessionEntry entry = (SessionEntry) HashtableHelper.b(this.sessions, key);
				// Values already set to null by earlier pruning or lookups are skipped.
				if (entry != null) {
					if (!entry.IsValid()) {
						expired.Add(key);
					}
					// Tracks the entry with the smallest creation stamp; on a tie the first one
					// seen is kept.
					if (entry.IsOlderThan(oldest)) oldest = entry;
				}
			}
			// The oldest entry is dropped even if it is still valid, so each pruning pass frees at
			// least one slot while any entry remains.
			if (oldest != null) {
				HashtableHelper.t(this.sessions, oldest.ComputeIdKey(), null);
			}
			for (int i = 0; i < expired.r(); i++) {
				HashtableHelper.t(this.sessions, (string) expired.W(i), null);
			}
		}
	}
	/// <summary>
	/// Computes the Adler-32 checksum: two running sums modulo 65521, starting at 1 and 0.
	/// </summary>
	sealed class Adler32Checksum: ChecksumBase {
		internal int Modulus = 65521;
		internal int SumA;
		internal int SumB;
		public Adler32Checksum() {
			// Starting SumA at 1 means the checksum of empty input is 1, not 0.
			SumA = 1;
			SumB = 0;
		}

		public void Update(byte[] data, int offset, int count) {
			for (int i = offset; i < offset + count; i++) {
				// Reducing at every byte keeps both sums below 65521, so int never overflows
				// however much data is fed in. Example: a single byte 0x61 gives SumA 98 and SumB
				// 98.
				SumA = (SumA + (data[i] & 255)) % Modulus;
				SumB = (SumB + SumA) % Modulus;
			}
		}

		public long GetChecksumValue() {
			// SumB fills the high 16 bits and SumA the low 16: the 0x61 example gives 0x00620062.
			return ((long) SumB << 16) + SumA;
		}

		public byte[] GetChecksumBytes() {
			long value = this.GetChecksumValue();
			byte[] result = new byte[4];
			// Writes the value big-endian, most significant byte first, so the 0x61 example yields
			// 00 62 00 62.
			for (int i = 0; i < 4; i++) result[i] = (byte) (value >> (24 - (8 * i)) & 255L);
			return result;
		}
	}
}
