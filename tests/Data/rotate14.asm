; Rotates through carry and nibble swaps. Results go to 0x20 and up.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        movlw   0x81
        movwf   0x20
        bcf     STATUS, C
        rlf     0x20, f         ; 0x02, C = 1
        rlf     0x20, f         ; 0x05, C = 0
        movlw   0x01
        movwf   0x21
        bsf     STATUS, C
        rrf     0x21, f         ; 0x80, C = 1
        rrf     0x21, w         ; W = 0xC0, C = 0
        movwf   0x22
        btfss   STATUS, C
        bsf     0x23, 0         ; 0x23 = 1
        movlw   0xA5
        movwf   0x24
        swapf   0x24, f         ; 0x5A
        goto    $
        end
